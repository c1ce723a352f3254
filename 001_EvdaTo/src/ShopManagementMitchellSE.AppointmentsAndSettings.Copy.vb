' Reads and writes shop data for a subclass of ShopManagement: appointments, vehicle
' recommendations, BOT settings, shop details, customer phones, text-message records and
' templates. Each read builds SQL text, fills a DataTable through _DatabaseConnection, and maps
' the rows into item objects, either in a private parse helper or inline. _IsEnhancedScheduler
' picks SM.Schedule or SM.RepairOrder as the appointment source for both reads and updates. Both
' query shapes must therefore emit the column aliases that ParseAppointmentsDataTable reads.
' Writes use positional OdbcCommand parameters or values with doubled quotes formatted into the
' SQL text, and GetCustomerPhones reads mobile titles from Settings, whose BOT keys GetSettings
' fills.
Imports System.Data.Odbc

Partial Public Class ShopManagementMitchellSE
    Inherits ShopManagement

    ''' <summary>
    ''' Maps rows from either appointment query into AppointmentItem objects by column alias, so an
    ''' alias renamed in any of the four SQL shapes makes the matching lookup here throw. Rows with
    ''' no matches give an empty list.
    ''' </summary>
    Private Function ParseAppointmentsDataTable(Results As DataTable) As List(Of AppointmentItem)
        Dim lst As New List(Of AppointmentItem)
        For Each r As DataRow In Results.Rows
            Dim a As New AppointmentItem()
            a.AppointmentID = CStr(r("AppointmentID"))
            a.AppointmentDate = CDate(r("AppointmentDate"))
            a.Hours = CDec(r("ScheduledHours"))
            a.Note = CStr(r("Note"))
            a.Category = CStr(r("Category"))

            ' Customer stays Nothing unless the id compares above zero. Comparing an Object with
            ' an Integer this way is late bound, so the file depends on Option Strict being off.
            If (r("CustomerID") > 0) Then
                Dim c As New CustomerItem
                c.CustomerID = CStr(r("CustomerID"))
                c.Company = CStr(r("Company"))
                c.FirstName = CStr(r("FirstName"))
                c.LastName = CStr(r("LastName"))

                a.Customer = c
            End If
            ' As with the customer, Vehicle is attached only when VehicleID compares above zero,
            ' and the year, make and model columns are read only in that case.
            If (r("VehicleID") > 0) Then
                Dim v As New VehicleItem
                v.VehicleID = CStr(r("VehicleID"))
                v.Year = CStr(r("VehicleYear"))
                v.Make = CStr(r("VehicleMake"))
                v.Model = CStr(r("VehicleModel"))

                a.Vehicle = v
            End If
            lst.Add(a)
        Next
        Return lst
    End Function

    ''' <summary>
    ''' Returns appointments whose start falls on any day from StartDate through EndDate inclusive.
    ''' The time parts of both arguments are dropped when they are formatted below.
    ''' </summary>
    Public Overrides Function GetAppointments(ByVal StartDate As DateTime, ByVal EndDate As DateTime) As List(Of AppointmentItem)
        Dim SQL As String = String.Empty
        If _IsEnhancedScheduler Then
            SQL &= " SELECT        SM.Schedule.ScheduleId AS AppointmentID, ISNULL(SM.Schedule.CustId, '') AS CustomerID, ISNULL(SM.Schedule.VehicleId, '') AS VehicleID, ISNULL(SM.fnGetCompanyNameByCustId(SM.Schedule.CustId), '') AS Company, "
            SQL &= "                          ISNULL(SM.Customers.FirstName, '') AS FirstName, ISNULL(SM.Customers.LastName, '') AS LastName, ISNULL(SM.VehicleYear(SM.Schedule.VehicleId), '') AS VehicleYear, "
            SQL &= "                          ISNULL(SM.VehicleMakeName(SM.Schedule.VehicleId), '') AS VehicleMake, ISNULL(SM.VehicleModelName(SM.Schedule.VehicleId), '') AS VehicleModel, SM.Schedule.StartDate AS AppointmentDate, "
            ' Derives hours from the schedule span in whole minutes, so the column matches
            ' SM.RepairOrder.ScheduledHours in the other branch; 09:00 to 10:30 is 90 minutes,
            ' cast to decimal and divided by 60, giving 1.50.
            SQL &= "                          CAST(DATEDIFF(minute, SM.Schedule.StartDate, SM.Schedule.EndDate) AS decimal(9,2)) / 60 AS ScheduledHours, ISNULL(SM.Schedule.Notes, '') AS Note, ISNULL(SM.Category.Description, '') AS Category "
            SQL &= " FROM            SM.Schedule LEFT OUTER JOIN"
            SQL &= "                          SM.Category ON SM.Schedule.CategoryId = SM.Category.CategoryId LEFT OUTER JOIN"
            SQL &= "                          SM.Customers ON SM.Schedule.CustId = SM.Customers.CustId"
            ' Rows with StatusId 4 are excluded. The literal times stretch the range over whole
            ' days, so StartDate equal to EndDate returns that single day from 0:0:0 to 23:59:59.
            ' This branch has no ORDER BY, so row order is not fixed here, unlike the RepairOrder
            ' branch.
            SQL &= " WHERE SM.Schedule.StatusId NOT IN (4) AND SM.Schedule.StartDate BETWEEN '{0} 0:0:0' AND '{1} 23:59:59'"

        Else
            SQL &= " SELECT        SM.RepairOrder.RepairOrderId AS AppointmentID, ISNULL(SM.RepairOrder.CustId, '') AS CustomerID, ISNULL(SM.RepairOrder.VehicleId, '') AS VehicleID, "
            SQL &= "                          ISNULL(SM.fnGetCompanyNameByCustId(SM.RepairOrder.CustId), '') AS Company, ISNULL(SM.Customers.FirstName, '') AS FirstName, ISNULL(SM.Customers.LastName, '') AS LastName, "
            SQL &= "                          ISNULL(SM.VehicleYear(SM.RepairOrder.VehicleId), '') AS VehicleYear, ISNULL(SM.VehicleMakeName(SM.RepairOrder.VehicleId), '') AS VehicleMake, ISNULL(SM.VehicleModelName(SM.RepairOrder.VehicleId), '') "
            SQL &= "                          AS VehicleModel, SM.RepairOrder.ScheduleDate AS AppointmentDate, SM.RepairOrder.ScheduledHours, ISNULL(SM.RepairOrder.Notes, '') AS Note, ISNULL(SM.Category.Description, '') AS Category"
            SQL &= " FROM            SM.RepairOrder LEFT OUTER JOIN"
            SQL &= "                          SM.Category ON SM.RepairOrder.CategoryId = SM.Category.CategoryId LEFT OUTER JOIN"
            SQL &= "                          SM.Customers ON SM.RepairOrder.CustId = SM.Customers.CustId"
            ' Repair orders in phase 8 are left out. {0} and {1} take the formatted start and end
            ' dates in that order.
            SQL &= " WHERE        (SM.RepairOrder.RepairOrderPhaseId <> 8) AND SM.RepairOrder.ScheduleDate BETWEEN '{0} 0:0:0' AND '{1} 23:59:59'"
            SQL &= " ORDER BY ScheduleDate"

        End If
        ' Both dates become yyyy-MM-dd text to fill the quoted placeholders, so the query compares
        ' the date columns against date strings.
        Return ParseAppointmentsDataTable(_DatabaseConnection.FillDataTable(String.Format(SQL, StartDate.ToString("yyyy-MM-dd"), EndDate.ToString("yyyy-MM-dd"))))
    End Function

    ''' <summary>
    ''' A 1970-01-01 start acts as a floor, so the overload below returns the customer's
    ''' appointments from any date after it.
    ''' </summary>
    Public Overrides Function GetAppointments(ByVal Customer As CustomerItem) As List(Of AppointmentItem)
        Return GetAppointments(Customer, New Date(1970, 1, 1))
    End Function

    ''' <summary>
    ''' Here {0} is the customer id and {1} the start date, the reverse of the date-range overload,
    ''' so the String.Format argument order below must stay in step.
    ''' </summary>
    Public Overrides Function GetAppointments(ByVal Customer As CustomerItem, ByVal StartDate As DateTime) As List(Of AppointmentItem)
        Dim SQL As String = String.Empty
        If _IsEnhancedScheduler Then
            SQL &= " SELECT        SM.Schedule.ScheduleId AS AppointmentID, ISNULL(SM.Schedule.CustId, '') AS CustomerID, ISNULL(SM.Schedule.VehicleId, '') AS VehicleID, ISNULL(SM.fnGetCompanyNameByCustId(SM.Schedule.CustId), '') AS Company, "
            SQL &= "                          ISNULL(SM.Customers.FirstName, '') AS FirstName, ISNULL(SM.Customers.LastName, '') AS LastName, ISNULL(SM.VehicleYear(SM.Schedule.VehicleId), '') AS VehicleYear, "
            SQL &= "                          ISNULL(SM.VehicleMakeName(SM.Schedule.VehicleId), '') AS VehicleMake, ISNULL(SM.VehicleModelName(SM.Schedule.VehicleId), '') AS VehicleModel, SM.Schedule.StartDate AS AppointmentDate, "
            SQL &= "                          CAST(DATEDIFF(minute, SM.Schedule.StartDate, SM.Schedule.EndDate) AS decimal(9,2)) / 60 AS ScheduledHours, ISNULL(SM.Schedule.Notes, '') AS Note, ISNULL(SM.Category.Description, '') AS Category"
            SQL &= " FROM            SM.Schedule LEFT OUTER JOIN"
            SQL &= "                          SM.Category ON SM.Schedule.CategoryId = SM.Category.CategoryId LEFT OUTER JOIN"
            SQL &= "                          SM.Customers ON SM.Schedule.CustId = SM.Customers.CustId"
            ' StartDate > 'yyyy-MM-dd' compares against midnight of that day, so an appointment at
            ' exactly 00:00 on the start date is excluded, while later times that day are
            ' included.
            SQL &= " WHERE SM.Schedule.StatusId NOT IN (4) AND SM.Schedule.StartDate > '{1}' AND SM.Schedule.CustId = '{0}' "
            SQL &= " ORDER BY StartDate "
        Else
            SQL &= " SELECT        SM.RepairOrder.RepairOrderId AS AppointmentID, ISNULL(SM.RepairOrder.CustId, '') AS CustomerID, ISNULL(SM.RepairOrder.VehicleId, '') AS VehicleID, "
            SQL &= "                          ISNULL(SM.fnGetCompanyNameByCustId(SM.RepairOrder.CustId), '') AS Company, ISNULL(SM.Customers.FirstName, '') AS FirstName, ISNULL(SM.Customers.LastName, '') AS LastName, "
            SQL &= "                          ISNULL(SM.VehicleYear(SM.RepairOrder.VehicleId), '') AS VehicleYear, ISNULL(SM.VehicleMakeName(SM.RepairOrder.VehicleId), '') AS VehicleMake, ISNULL(SM.VehicleModelName(SM.RepairOrder.VehicleId), '') "
            SQL &= "                          AS VehicleModel, SM.RepairOrder.ScheduleDate AS AppointmentDate, SM.RepairOrder.ScheduledHours, ISNULL(SM.RepairOrder.Notes, '') AS Note, ISNULL(SM.Category.Description, '') AS Category"
            SQL &= " FROM            SM.RepairOrder LEFT OUTER JOIN"
            SQL &= "                          SM.Category ON SM.RepairOrder.CategoryId = SM.Category.CategoryId LEFT OUTER JOIN"
            SQL &= "                          SM.Customers ON SM.RepairOrder.CustId = SM.Customers.CustId"
            ' Unlike the Schedule branch, which excludes one status, this branch keeps only phase
            ' 9 rows, so the two modes return different sets for the same customer.
            SQL &= " WHERE        (ScheduleDate > '{1}') AND (SM.RepairOrder.RepairOrderPhaseId = 9) AND SM.RepairOrder.CustID = '{0}' " '9=completed/invoiced
            SQL &= " ORDER BY ScheduleDate"

        End If
        ' Single quotes in the customer id are doubled before formatting, so O'Hara becomes
        ' O''Hara inside the quoted literal.
        Return ParseAppointmentsDataTable(_DatabaseConnection.FillDataTable(String.Format(SQL, Replace(Customer.CustomerID, "'", "''"), StartDate.ToString("yyyy-MM-dd"))))
    End Function

    ''' <summary>
    ''' The names read here follow the recommendation queries: CustID matches the unaliased
    ''' SM.Customers.CustId, and RecommendationID matches RecommendationId because DataTable column
    ''' lookup ignores case when the name is unique.
    ''' </summary>
    Private Function ParseRecommendationsDataTable(Results As DataTable) As List(Of RecommendationItem)
        Dim lst As New List(Of RecommendationItem)
        For Each r As DataRow In Results.Rows
            Dim a As New RecommendationItem()
            a.RecommendationID = CStr(r("RecommendationID"))
            a.RecommendText = CStr(r("RecommendText"))
            a.RecommendDate = CDate(r("RecommendDate"))
            a.CategoryID = CStr(r("CategoryID"))
            a.Category = CStr(r("Category"))

            ' Both recommendation queries reach Customers through inner joins, but the same
            ' above-zero test as for appointments still decides whether Customer is set.
            If (r("CustID") > 0) Then
                Dim c As New CustomerItem
                c.CustomerID = CStr(r("CustID"))
                c.Company = CStr(r("Company"))
                c.FirstName = CStr(r("FirstName"))
                c.LastName = CStr(r("LastName"))
                a.Customer = c
            End If
            If (r("VehicleID") > 0) Then
                Dim v As New VehicleItem
                v.VehicleID = CStr(r("VehicleID"))
                v.Year = CStr(r("VehicleYear"))
                v.Make = CStr(r("VehicleMake"))
                v.Model = CStr(r("VehicleModel"))

                a.Vehicle = v
            End If
            lst.Add(a)
        Next
        Return lst
    End Function

    ''' <summary>
    ''' Returns one vehicle's recommendations, oldest first. The customer comes from the vehicle's
    ''' owner through SM.Vehicle, and the inner joins drop any recommendation that lacks a matching
    ''' category, vehicle or owner row.
    ''' </summary>
    Public Overrides Function GetRecommendations(ByVal Vehicle As VehicleItem) As List(Of RecommendationItem)
        Dim SQL As String = String.Empty


        SQL &= " SELECT SM.Recommendations.RecommendationId, SM.Customers.CustId, SM.Recommendations.VehicleId, "
        SQL &= " 		ISNULL(SM.Recommendations.CategoryId, '') AS CategoryID, ISNULL(SM.Category.Description, '') AS Category, "
        SQL &= "         SM.Recommendations.RecommendText, SM.Recommendations.RecommendDate,"
        SQL &= " 		ISNULL(SM.fnGetCompanyNameByCustId(Customers.CustId), '') AS Company, ISNULL(SM.Customers.FirstName, '') AS FirstName, ISNULL(SM.Customers.LastName, '') AS LastName, "
        SQL &= "         ISNULL(SM.VehicleYear(Recommendations.VehicleId), '') AS VehicleYear, ISNULL(SM.VehicleMakeName(Recommendations.VehicleId), '') AS VehicleMake, ISNULL(SM.VehicleModelName(Recommendations.VehicleId), '') AS VehicleModel"
        SQL &= " 	FROM	SM.Recommendations INNER JOIN"
        SQL &= "             SM.Category ON SM.Recommendations.CategoryId = SM.Category.CategoryId INNER JOIN"
        SQL &= "             SM.Vehicle ON SM.Recommendations.VehicleId = SM.Vehicle.VehicleId INNER JOIN"
        SQL &= "             SM.Customers ON SM.Vehicle.CustId = SM.Customers.CustId"
        ' The vehicle id has its single quotes doubled below before it replaces {0}.
        SQL &= " WHERE SM.Recommendations.VehicleID = '{0}' " & " ORDER BY RecommendDate"
        Return ParseRecommendationsDataTable(_DatabaseConnection.FillDataTable(String.Format(SQL, Replace(Vehicle.VehicleID, "'", "''"))))
    End Function

    ''' <summary>
    ''' Returns recommendations across all vehicles dated from StartDate through EndDate, widened to
    ''' whole days the same way as the appointment range query.
    ''' </summary>
    Public Overrides Function GetRecommendations(ByVal StartDate As DateTime, ByVal EndDate As DateTime) As List(Of RecommendationItem)
        Dim SQL As String = String.Empty


        SQL &= " SELECT SM.Recommendations.RecommendationId, SM.Customers.CustId, SM.Recommendations.VehicleId, "
        SQL &= " 		ISNULL(SM.Recommendations.CategoryId, '') AS CategoryID, ISNULL(SM.Category.Description, '') AS Category, "
        SQL &= "         SM.Recommendations.RecommendText, SM.Recommendations.RecommendDate,"
        SQL &= " 		ISNULL(SM.fnGetCompanyNameByCustId(Customers.CustId), '') AS Company, ISNULL(SM.Customers.FirstName, '') AS FirstName, ISNULL(SM.Customers.LastName, '') AS LastName, "
        SQL &= "         ISNULL(SM.VehicleYear(Recommendations.VehicleId), '') AS VehicleYear, ISNULL(SM.VehicleMakeName(Recommendations.VehicleId), '') AS VehicleMake, ISNULL(SM.VehicleModelName(Recommendations.VehicleId), '') AS VehicleModel"
        SQL &= " 	FROM	SM.Recommendations INNER JOIN"
        SQL &= "             SM.Category ON SM.Recommendations.CategoryId = SM.Category.CategoryId INNER JOIN"
        SQL &= "             SM.Vehicle ON SM.Recommendations.VehicleId = SM.Vehicle.VehicleId INNER JOIN"
        SQL &= "             SM.Customers ON SM.Vehicle.CustId = SM.Customers.CustId"
        SQL &= " 	WHERE RecommendDate BETWEEN '{0} 0:0:0' AND '{1} 23:59:59' " & " ORDER BY RecommendDate"
        Return ParseRecommendationsDataTable(_DatabaseConnection.FillDataTable(String.Format(SQL, StartDate.ToString("yyyy-MM-dd"), EndDate.ToString("yyyy-MM-dd"))))
    End Function

    ''' <summary>
    ''' Overwrites only keys that the caller's dictionary already holds, so unknown BOT keys in the
    ''' table are ignored. Keys absent from the table keep their incoming values. The caller's
    ''' dictionary is changed in place and then returned.
    ''' </summary>
    Protected Overrides Function GetSettings(ByVal SettingsDictionary As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        ' In LIKE, % matches any suffix and the dot is literal, so only keys beginning with BOT.
        ' are read. The raw database value is stored unchanged, without type conversion.
        Dim rows As DataRowCollection = _DatabaseConnection.FillDataTable("SELECT [key], [VALUE] FROM SM.SharedSettings WHERE [Key] LIKE 'BOT.%'").Rows
        For Each row As DataRow In rows
            If SettingsDictionary.ContainsKey(CStr(row("Key"))) Then
                SettingsDictionary.Item(CStr(row("Key"))) = row("Value")
            End If
        Next
        Return SettingsDictionary
    End Function

    ''' <summary>
    ''' Updates the row for Key if it exists and inserts it otherwise, in one batch inside one
    ''' transaction.
    ''' </summary>
    Protected Overrides Sub InsertOrUpdateSetting(ByVal Key As String, ByVal Value As Object)
        Dim SQL As String = String.Empty
        Dim val As String

        SQL = "begin tran "
        ' UPDLOCK with SERIALIZABLE keeps the checked key range locked until commit, so two
        ' concurrent calls for a new key cannot both see it missing and both insert.
        SQL &= " if exists (select * from sm.SharedSettings with (updlock,serializable) where [KEY] = '{0}') "
        SQL &= " begin "
        SQL &= "    update sm.SharedSettings set [value] = '{1}'"
        SQL &= "    where [key] = '{0}'"
        SQL &= " end "
        SQL &= " else "
        SQL &= " begin "
        SQL &= "    insert into sm.SharedSettings ([key], [value]) "
        SQL &= "    values ('{0}', '{1}') "
        SQL &= " end "
        SQL &= " commit tran "
        ' DateTime values are written as yyyy-MM-dd HH:mm:ss, and every other value as its
        ' ToString text. A Nothing Value fails at ToString before any SQL runs.
        If TypeOf (Value) Is DateTime Then
            val = CDate(Value).ToString("yyyy-MM-dd HH:mm:ss")
        Else
            val = Value.ToString
        End If
        ' Key and value both have their single quotes doubled, and each is used twice in the batch
        ' through {0} and {1}.
        _DatabaseConnection.Execute(String.Format(SQL, Replace(Key, "'", "''"), val.Replace("'", "''")))
    End Sub

    ''' <summary>
    ''' This shop system is treated as a single location, which is why GetShops returns a list with
    ''' one entry.
    ''' </summary>
    Public Overrides Function IsMultiLocation() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Only categories flagged Display = 1 are returned, built by FillKeyValuePairList from the
    ''' CategoryID and Description columns.
    ''' </summary>
    Public Overrides Function GetCategories() As List(Of KeyValuePair(Of String, String))
        Return _DatabaseConnection.FillKeyValuePairList("SELECT CategoryID, Description FROM SM.Category WHERE Display = 1")
    End Function

    Public Overrides Function GetShop() As ShopItem
        Dim item As New ShopItem
        ' Every column is a scalar subquery in a SELECT without FROM, so the result is always
        ' exactly one row. A missing key gives NULL, and with duplicate keys TOP 1 without ORDER
        ' BY picks any one of them.
        Dim SQL As String = "     SELECT (SELECT TOP 1 [VALUE] FROM SM.SharedSettings WHERE [KEY] = 'Common.ShopData.ShopName') AS ShopName,"
        SQL &= " 		   (SELECT TOP 1 [VALUE] FROM SM.SharedSettings WHERE [KEY] = 'Common.ShopData.Address') AS [Address],"
        SQL &= " 		   (SELECT TOP 1 [VALUE] FROM SM.SharedSettings WHERE [KEY] = 'Common.ShopData.City') AS City,"
        SQL &= " 		   (SELECT TOP 1 [VALUE] FROM SM.SharedSettings WHERE [KEY] = 'Common.ShopData.State') AS State,"
        SQL &= " 		   (SELECT TOP 1 [VALUE] FROM SM.SharedSettings WHERE [KEY] = 'Common.ShopData.Zip') AS ZipCode,"
        SQL &= " 		   (SELECT TOP 1 [VALUE] FROM SM.SharedSettings WHERE [KEY] = 'Common.ShopData.Phone') AS Phone"

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)

        If (dt.Rows.Count = 1) Then
            Dim R As DataRow = dt.Rows(0)
            ' CheckDbNull turns each NULL column into an empty string before the cast, so shop
            ' fields that were never set come back empty rather than failing.
            item.Name = CStr(Utilities.CheckDbNull(R("ShopName"), String.Empty))
            item.Address = CStr(Utilities.CheckDbNull(R("Address"), String.Empty))
            item.City = CStr(Utilities.CheckDbNull(R("City"), String.Empty))
            item.State = CStr(Utilities.CheckDbNull(R("State"), String.Empty))
            item.Zip = CStr(Utilities.CheckDbNull(R("ZipCode"), String.Empty))
            item.Phone = CStr(Utilities.CheckDbNull(R("Phone"), String.Empty))
            ' The phone is passed again through CheckDbNull, then through
            ' Utilities.RemoveNonNumeric, before it is stored.
            item.Phone = Utilities.RemoveNonNumeric(CStr(Utilities.CheckDbNull(item.Phone, String.Empty)))

        End If
        Return item
    End Function

    ''' <summary>
    ''' Wraps GetShop in a list, matching IsMultiLocation returning False.
    ''' </summary>
    Public Overrides Function GetShops() As List(Of ShopItem)
        Dim lst As New List(Of ShopItem)
        lst.Add(GetShop)
        Return lst
    End Function

    ''' <summary>
    ''' Returns the Description of every SM.PhoneDesc row. The Object value is added to a List(Of
    ''' String) through implicit conversion.
    ''' </summary>
    Public Overrides Function GetPhoneDescriptions() As List(Of String)
        Dim lst As New List(Of String)
        Dim SQL As String = "SELECT * FROM SM.PhoneDesc"
        Dim dt As DataTable
        dt = _DatabaseConnection.FillDataTable(SQL)
        For Each dr As DataRow In dt.Rows
            lst.Add(dr("Description"))
        Next
        Return lst
    End Function

    ''' <summary>
    ''' Lists a customer's phone numbers via the CustomerPhones link table. The inner join to
    ''' PhoneDesc drops numbers whose description id has no match, and SMS flags come from the
    ''' mobile titles in Settings.
    ''' </summary>
    Public Overrides Function GetCustomerPhones(ByVal Customer As CustomerItem) As List(Of PhoneNumberItem)
        Dim lst As New List(Of PhoneNumberItem)

        Dim SQL As String = String.Empty
        SQL &= " SELECT        SM.PhoneNum.PhoneId, SM.PhoneNum.PhoneDescId AS PhoneTypeID, SM.CustomerPhones.CustID AS CustomerID, " & vbCrLf
        SQL &= " 			SM.PhoneNum.PhoneNum AS PhoneNumber, ISNULL(SM.PhoneNum.Ext, '') As Extension, SM.PhoneDesc.Description AS PhoneType"
        ' The Note column is selected only when _IsPhoneNumberNote is set. The read further down
        ' checks the same flag, because reading Note without selecting it would throw.
        If _IsPhoneNumberNote Then
            SQL &= " 			,ISNULL(SM.PhoneNum.Note, '') AS [Note]"
        End If
        SQL &= " FROM            SM.PhoneNum INNER JOIN" & vbCrLf
        SQL &= "                         SM.CustomerPhones ON SM.PhoneNum.PhoneId = SM.CustomerPhones.PhoneId INNER JOIN" & vbCrLf
        SQL &= "                         SM.PhoneDesc ON SM.PhoneNum.PhoneDescId = SM.PhoneDesc.PhoneDescId" & vbCrLf
        SQL &= " WHERE SM.CustomerPhones.CustID = '{0}'"


        Dim dt As DataTable
        dt = _DatabaseConnection.FillDataTable(String.Format(SQL, Replace(Customer.CustomerID, "'", "''")))

        For Each dr As DataRow In dt.Rows
            Dim pn As New PhoneNumberItem
            pn.PhoneID = CStr(dr("PhoneID"))
            pn.PhoneType = CStr(dr("PhoneType"))
            pn.Extension = CStr(dr("Extension"))
            If _IsPhoneNumberNote Then
                pn.Note = CStr(dr("Note"))
            End If
            pn.PhoneNumber = Utilities.RemoveNonNumeric(CStr(dr("PhoneNumber")))

            ' Compares the phone's type text with the configured mobile titles. The primary title
            ' is tested first, so a type that matches both titles only sets IsPrimarySMS.
            If pn.PhoneType = Settings("BOT.MessageManager.sMobileTitle1") Then
                pn.IsPrimarySMS = True
            ElseIf pn.PhoneType = Settings("BOT.MessageManager.sMobileTitle2") Then
                pn.IsSecondarySMS = True
            End If

            lst.Add(pn)
        Next

        Return lst
    End Function

    ''' <summary>
    ''' Records one sent or received text in SM.BOT_Text_Transaction and returns True once Execute
    ''' returns without throwing.
    ''' </summary>
    Public Overrides Function InsertTextMessageTransaction(ByVal TextMessage As TextMessageItem) As Boolean
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO SM.BOT_Text_Transaction (PhoneNum, TextMessage, TimeSent, Direction, CustID, msgGUID, CustName, MediaUrl)"
        ' OdbcCommand binds ? markers by position, not by the @ names, so the AddWithValue calls
        ' below must stay in the same order as the column list.
        SQL &= " VALUES(?, ?, ?, ?, ?, ?, ?, ?)"

        ' A missing customer or empty id is replaced with CustomerItem("NULL") on the caller's
        ' TextMessage. That "NULL" text is then the marker passed to MakeDbNull for the CustID
        ' parameter.
        If (TextMessage.Customer Is Nothing OrElse TextMessage.Customer.CustomerID = String.Empty) Then
            TextMessage.Customer = New CustomerItem("NULL")
        End If
        Dim cmd As New OdbcCommand(SQL)
        cmd.Parameters.AddWithValue("@PhoneNum", If(TextMessage.Phone, String.Empty))
        cmd.Parameters.AddWithValue("@TextMessage", If(TextMessage.Message, String.Empty))
        ' The "s" format writes TimeSent as yyyy-MM-ddTHH:mm:ss text. The same form is used for
        ' the appointment dates in UpdateAppointment.
        cmd.Parameters.AddWithValue("@TimeSent", TextMessage.TimeSent.ToString("s"))
        cmd.Parameters.AddWithValue("@Direction", TextMessageItem.DirectionToString(TextMessage.Direction))
        cmd.Parameters.AddWithValue("@CustID", Utilities.MakeDbNull(TextMessage.Customer.CustomerID, "NULL"))
        ' A Nothing MessageGuid and the other Nothing strings are sent as empty strings.
        cmd.Parameters.AddWithValue("@msgGUID", If(TextMessage.MessageGuid Is Nothing, String.Empty, TextMessage.MessageGuid.ToString))
        cmd.Parameters.AddWithValue("@CustName", If(TextMessage.ContactName, String.Empty))
        cmd.Parameters.AddWithValue("@MediaUrl", If(TextMessage.MediaUrl, String.Empty))
        _DatabaseConnection.Execute(cmd)

        Return True
    End Function

    ''' <summary>
    ''' Writes notes and timing back to whichever table _IsEnhancedScheduler selects. Parameters are
    ''' bound in the order of the ? markers.
    ''' </summary>
    Public Overrides Sub UpdateAppointment(ByVal Appointment As AppointmentItem)
        If _IsEnhancedScheduler Then
            Dim SQL As String = "UPDATE SM.Schedule SET [Notes] = ?, StartDate = ?, EndDate = ? WHERE ScheduleID = ?"
            Dim updateCmd As New OdbcCommand(SQL)
            updateCmd.Parameters.AddWithValue("@Notes", If(Appointment.Note, String.Empty))
            updateCmd.Parameters.AddWithValue("@StartDate", Appointment.AppointmentDate.ToString("s"))
            ' EndDate is derived back from Hours, the inverse of the DATEDIFF/60 in the reads; a
            ' start at 09:00 with Hours 1.5 adds 90 minutes, giving 10:30.
            updateCmd.Parameters.AddWithValue("@EndDate", DateAdd(DateInterval.Minute, CDbl(Appointment.Hours * 60), Appointment.AppointmentDate).ToString("s"))
            updateCmd.Parameters.AddWithValue("@ScheduleID", Appointment.AppointmentID)
            _DatabaseConnection.Execute(updateCmd)

            ' Each canned job is inserted as a new row with Time 0 on every call. Existing
            ' ScheduleCannedJob rows for the appointment are neither checked nor removed.
            If Appointment.CannedJobs IsNot Nothing AndAlso Appointment.CannedJobs.Count > 0 Then
                For Each job As CannedJobItem In Appointment.CannedJobs
                    SQL = "INSERT INTO SM.ScheduleCannedJob (ScheduleID, CannedJobID, CategoryId, [Name], [Description], [Time]) VALUES (?, ?, ?, ?, ?, 0)"
                    Dim cmd As New OdbcCommand(SQL)
                    cmd.Parameters.AddWithValue("@ScheduleID", Appointment.AppointmentID)
                    cmd.Parameters.AddWithValue("@CannedJobID", job.CannedJobID)
                    cmd.Parameters.AddWithValue("@CategoryId", Utilities.MakeDbNull(job.CategoryID, String.Empty))
                    cmd.Parameters.AddWithValue("@Name", job.Name)
                    cmd.Parameters.AddWithValue("@Description", job.Description)
                    _DatabaseConnection.Execute(cmd)
                Next
            End If
        Else
            ' RepairOrder mode updates only notes and schedule date. Hours and CannedJobs on the
            ' item are not written in this mode.
            Dim SQL As String = "UPDATE SM.RepairOrder SET [Notes] = ?, ScheduleDate = ? WHERE RepairOrderId = ?"
            Dim updateCmd As New OdbcCommand(SQL)
            updateCmd.Parameters.AddWithValue("@Notes", If(Appointment.Note, String.Empty))
            updateCmd.Parameters.AddWithValue("@ScheduleDate", Appointment.AppointmentDate.ToString("s"))
            updateCmd.Parameters.AddWithValue("@RepairOrderId", Appointment.AppointmentID)
            _DatabaseConnection.Execute(updateCmd)
        End If

    End Sub



    ''' <summary>
    ''' Returns every template. TemplateID is read through ToString so a numeric id arrives as text,
    ''' while name and message are cast with CStr.
    ''' </summary>
    Public Overrides Function GetTextMessageTemplates() As List(Of TitleDescriptionItem)
        Dim lst As New List(Of TitleDescriptionItem)
        Dim SQL As String = "SELECT * FROM SM.BOT_Text_Template  "
        Dim dt As DataTable
        dt = _DatabaseConnection.FillDataTable(SQL)
        For Each dr As DataRow In dt.Rows
            Dim pt As New TitleDescriptionItem((dr("TemplateID").ToString), CStr(dr("TemplateName")), CStr(dr("TemplateMessage")))

            lst.Add(pt)
        Next
        Return lst
    End Function

    ''' <summary>
    ''' Returns Nothing when no template has the id. TemplateID is ByRef but is never reassigned
    ''' here.
    ''' </summary>
    Public Overrides Function GetTextMessageTempate(ByRef TemplateID As String) As TitleDescriptionItem
        Dim t As TitleDescriptionItem = Nothing
        Dim SQL As String = "select * from SM.BOT_Text_Template where templateid = '" & Replace(TemplateID, "'", "''") & "'"
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If (dt.Rows.Count > 0) Then
            t = New TitleDescriptionItem(CStr(dt.Rows(0)("TemplateID")), CStr(dt.Rows(0)("TemplateName")), CStr(dt.Rows(0)("TemplateMessage")))
        End If
        Return t
    End Function

    ''' <summary>
    ''' The insert and SCOPE_IDENTITY() run as one batch, so Scalar returns the identity generated
    ''' by this insert, converted with CInt. Title and Description are embedded through
    ''' Utilities.Parameter.
    ''' </summary>
    Public Overrides Function InsertTextMessageTemplate(ByVal TextTemplate As TitleDescriptionItem) As Integer
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO SM.BOT_Text_Template(TemplateName, TemplateMessage) "
        SQL &= " VALUES('{0}', '{1}') "
        SQL &= " SELECT SCOPE_IDENTITY(); "
        SQL = String.Format(SQL, Utilities.Parameter(TextTemplate.Title), Utilities.Parameter(TextTemplate.Description))
        Return CInt(_DatabaseConnection.Scalar(SQL))
    End Function

    ''' <summary>
    ''' The ? markers are bound in order: name, message, then id. A Nothing Title or Description is
    ''' written as an empty string.
    ''' </summary>
    Public Overrides Sub UpdateTextMessageTemplate(ByVal TextTemplate As TitleDescriptionItem)
        Dim SQL As String = String.Empty
        SQL &= " UPDATE [SM].[BOT_Text_Template]"
        SQL &= "    SET [TemplateName] = ? "
        SQL &= "       ,[TemplateMessage] = ? "
        SQL &= "  WHERE [TemplateID] = ?"
        Dim cmd As New OdbcCommand(SQL)
        cmd.Parameters.AddWithValue("@TemplateName", If(TextTemplate.Title, String.Empty))
        cmd.Parameters.AddWithValue("@TemplateMessage", If(TextTemplate.Description, String.Empty))
        cmd.Parameters.AddWithValue("@TemplateID", TextTemplate.ID)
        _DatabaseConnection.Execute(cmd)
    End Sub
End Class
