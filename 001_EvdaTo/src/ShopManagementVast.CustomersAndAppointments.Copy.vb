' Reads and updates shop data (appointments, customers, phones, canned jobs, black-out dates,
' lube-sticker selections) in a SQL database through the shared _DatabaseConnection. Each method
' builds a SQL string, runs it with FillDataTable, Scalar, Execute or FillKeyValuePairList, and
' copies the result columns into item objects. The appointment and canned-job queries share
' private parsers, so each query feeding a parser must return the column aliases that parser
' reads. Phone and vehicle lookups first find a customer number and then call GetCustomer for the
' full record, so they share its numeric-ID rule. Results are limited to one location through
' GetLocationID, which is matched against COMPANY, HOME_SHOP or LocationID.
Partial Public Class ShopManagementVast
    Inherits ShopManagement

    ''' <summary>
    ''' Removes every black-out row for the current location that falls on the same calendar day as
    ''' BlackOutDate. Both sides are cast to DATE, so a row stored at 14:30 on that day still
    ''' matches.
    ''' </summary>
    Public Overrides Sub DeleteBlackOutDate(ByVal BlackOutDate As Date)

        ' Formatting as yyyy-MM-dd gives SQL Server a date string that it reads the same way
        ' whatever its language or date-format settings.
        _DatabaseConnection.Execute(String.Format("DELETE FROM [BOT_LSP_BlackOut] WHERE CAST(BlackOutDate AS DATE) = CAST('{0}' AS DATE) AND LocationID = '{1}' ", BlackOutDate.Date.ToString("yyyy-MM-dd"), GetLocationID))


    End Sub

    Public Overrides Sub DeleteRecommendation(ByVal Recommendation As RecommendationItem)

    End Sub

    Public Overrides Sub DeleteTextMessageTemplate(ByVal TemplateID As String)

        Dim Query As String
        ' Doubling single quotes keeps TemplateID inside the SQL string literal. For example, a'b
        ' becomes a''b.
        Query = "DELETE FROM BOT_Text_Template WHERE TemplateID = '" & Replace(TemplateID, "'", "''") & "'"

        _DatabaseConnection.Execute(Query)

    End Sub

    ''' <summary>
    ''' Returns one item per advanced schedule, sorted by canned-job description. The INNER JOIN
    ''' drops schedules whose CannedJobID has no CATPACKHD row. The LEFT JOIN keeps jobs that have
    ''' no matching CLASS row.
    ''' </summary>
    Public Overrides Function GetAdvancedSchedules() As List(Of AdvancedScheduleItem)

        Dim lstAdvancedSchedules As New List(Of AdvancedScheduleItem)
        Dim Query As String = String.Empty
        Query += "          	SELECT BOT_LSP_AdvSched.AdvSchedId, PACK_NAME AS CannedJobID, PACK_DESC AS [Name], PACK_NOTES AS [Description],"
        Query += "          			CLASS.CLASS AS CategoryID, CLASS.Description AS Category, BOT_LSP_AdvSched.AutoAddRec, "
        Query += "                     BOT_LSP_AdvSched.AutoAddAppt, BOT_LSP_AdvSched.OdoInterval, BOT_LSP_AdvSched.DaysInterval, BOT_LSP_AdvSched.RecText, BOT_LSP_AdvSched.ApptLaborHrs, "
        Query += "                     BOT_LSP_AdvSched.DeleteOldRec"
        Query += "          	FROM	BOT_LSP_AdvSched INNER JOIN	"
        Query += " 					CATPACKHD ON BOT_LSP_AdvSched.CannedJobID = CATPACKHD.PACK_NAME LEFT OUTER JOIN"
        Query += "          			CLASS ON CATPACKHD.PACK_CLASS = CLASS.DESC2CHAR  "
        ' Here jobs are filtered on DISABLED = 0, while the two GetCannedJobs queries filter on
        ' DELETED = 0.
        Query += "          	WHERE CATPACKHD.DISABLED = 0 ORDER BY PACK_DESC"

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(Query)

        For Each dr As DataRow In dt.Rows

            Dim asi As New AdvancedScheduleItem
            asi.AdvancedScheduleID = dr.Item("AdvSchedID")
            asi.AutoAddRecommendation = dr.Item("AutoAddRec")
            asi.AutoAddAppointment = dr.Item("AutoAddAppt")
            asi.LaborHours = dr.Item("ApptLaborHrs")
            asi.Recommendation = dr.Item("RecText")
            asi.OdometerInterval = dr.Item("OdoInterval")
            asi.DaysInterval = dr.Item("DaysInterval")
            asi.CannedJob.CannedJobID = dr.Item("CannedJobID")
            asi.CannedJob.Name = dr.Item("Name")
            asi.CannedJob.Description = dr.Item("Description")
            ' Only the category columns come from the LEFT JOIN and can be NULL, so CheckDbNull
            ' turns them into empty strings. The other columns are assigned directly, so a NULL in
            ' any of them raises a cast error.
            asi.CannedJob.CategoryID = Utilities.CheckDbNull(dr.Item("CategoryID"), String.Empty)
            asi.CannedJob.Category = Utilities.CheckDbNull(dr.Item("Category"), String.Empty)
            ' A job with Name "LOF" and Description "Lube oil filter" gets the DisplayName "LOF -
            ' Lube oil filter". ParseCannedJobsDataTable uses the Name alone.
            asi.CannedJob.DisplayName = asi.CannedJob.Name & " - " & asi.CannedJob.Description

            lstAdvancedSchedules.Add(asi)

        Next

        Return lstAdvancedSchedules

    End Function


    Public Overrides Function GetAppointments(ByVal Customer As CustomerItem) As List(Of AppointmentItem)

        ' Passes a fixed early start date to the dated overload, so only the date filter there
        ' limits which of the customer's appointments come back.
        Return GetAppointments(Customer, New Date(1970, 1, 1))

    End Function

    ''' <summary>
    ''' Joins estimate headers to appointments on both company and estimate number. Results are
    ''' limited to the current location, this customer and arrivals strictly after midnight of
    ''' StartDate. Company is a literal empty string, and Note and Category both come from
    ''' WORK_TYPE, so the rows have every column ParseAppointmentsDataTable reads.
    ''' </summary>
    Public Overrides Function GetAppointments(ByVal Customer As CustomerItem, ByVal StartDate As Date) As List(Of AppointmentItem)

        Dim Query As String = String.Empty
        Query += " SELECT        ESTMTEHDR.ESTIMATE_NUMBER AS AppointmentID, ISNULL(ESTMTEHDR.CUSTOMER_NUMBER, 0) AS CustomerID, ISNULL(ESTMTEHDR.CAR_NUMBER, 0) AS VehicleID, APPOINT.ARRIVAL_TIME AS AppointmentDate, "
        ' ScheduledHours is the minutes from arrival to completion divided by 60. For 09:00 to
        ' 10:30 that is 90 / 60 = 1.5. Casting to decimal before dividing keeps the fraction.
        Query += " 						 CAST(DATEDIFF(MINUTE, ARRIVAL_TIME, COMPLETE_TIME) AS decimal(9,2)) / 60 AS ScheduledHours,"
        Query += "                          ISNULL(ESTMTEHDR.CAR_YEAR, '') AS VehicleYear, ISNULL(ESTMTEHDR.MAKE, '') AS VehicleMake, ISNULL(ESTMTEHDR.MODEL, '') AS VehicleModel, ISNULL(ESTMTEHDR.FIRST_NAME, '') AS FirstName, "
        Query += "                          ISNULL(ESTMTEHDR.LAST_NAME, '') AS LastName, '' AS Company, APPOINT.WORK_TYPE AS Note, APPOINT.WORK_TYPE AS Category"
        Query += " FROM            ESTMTEHDR INNER JOIN"
        Query += "                          APPOINT ON ESTMTEHDR.COMPANY = APPOINT.COMPANY AND ESTMTEHDR.ESTIMATE_NUMBER = APPOINT.ESTIMATE_NUMBER"
        ' Because the comparison is >, an appointment at exactly 0:00 on StartDate is left out.
        Query += " WHERE ESTMTEHDR.COMPANY = '{0}' AND ESTMTEHDR.CUSTOMER_NUMBER = '{1}' AND ARRIVAL_TIME > '{2} 0:0:0' "

        ' The location ID is inserted as returned, and the customer ID has its quotes doubled so
        ' it stays inside its string literal.
        Return ParseAppointmentsDataTable(_DatabaseConnection.FillDataTable(String.Format(Query, GetLocationID(), Replace(Customer.CustomerID, "'", "''"), StartDate.ToString("yyyy-MM-dd"))))

    End Function

    ''' <summary>
    ''' Uses the same columns as the customer overload, so the same parser applies. Rows are
    ''' filtered only by location and by the arrival window.
    ''' </summary>
    Public Overrides Function GetAppointments(ByVal StartDate As Date, ByVal EndDate As Date) As List(Of AppointmentItem)

        Dim Query As String = String.Empty
        Query += " SELECT        ESTMTEHDR.ESTIMATE_NUMBER AS AppointmentID, ISNULL(ESTMTEHDR.CUSTOMER_NUMBER, 0) AS CustomerID, ISNULL(ESTMTEHDR.CAR_NUMBER, 0) AS VehicleID, APPOINT.ARRIVAL_TIME AS AppointmentDate, "
        Query += " 						 CAST(DATEDIFF(MINUTE, ARRIVAL_TIME, COMPLETE_TIME) AS decimal(9,2)) / 60 AS ScheduledHours,"
        Query += "                          ISNULL(ESTMTEHDR.CAR_YEAR, '') AS VehicleYear, ISNULL(ESTMTEHDR.MAKE, '') AS VehicleMake, ISNULL(ESTMTEHDR.MODEL, '') AS VehicleModel, ISNULL(ESTMTEHDR.FIRST_NAME, '') AS FirstName, "
        Query += "                          ISNULL(ESTMTEHDR.LAST_NAME, '') AS LastName, '' AS Company, APPOINT.WORK_TYPE AS Note, APPOINT.WORK_TYPE AS Category"
        Query += " FROM            ESTMTEHDR INNER JOIN"
        Query += "                          APPOINT ON ESTMTEHDR.COMPANY = APPOINT.COMPANY AND ESTMTEHDR.ESTIMATE_NUMBER = APPOINT.ESTIMATE_NUMBER"
        ' Both days are inclusive, up to 23:59:59 on EndDate.
        Query += " WHERE ESTMTEHDR.COMPANY = '{0}' AND ARRIVAL_TIME BETWEEN '{1} 0:0:0' AND '{2} 23:59:59'"

        Return ParseAppointmentsDataTable(_DatabaseConnection.FillDataTable(String.Format(Query, GetLocationID(), StartDate.ToString("yyyy-MM-dd"), EndDate.ToString("yyyy-MM-dd"))))

    End Function

    ''' <summary>
    ''' Converts each result row into an AppointmentItem. A CustomerItem and a VehicleItem are
    ''' attached only when their ID column is not empty. Both queries wrap those IDs in
    ''' ISNULL(...,0), so a missing customer or vehicle arrives as 0 and the objects are still
    ''' attached.
    ''' </summary>
    Private Function ParseAppointmentsDataTable(ByVal Results As DataTable) As List(Of AppointmentItem)

        Dim lstAppointments As New List(Of AppointmentItem)

        For Each AppointmentRow As DataRow In Results.Rows()
            Dim oAppointment As New AppointmentItem
            oAppointment.AppointmentID = AppointmentRow.Item("AppointmentID")
            oAppointment.AppointmentDate = AppointmentRow.Item("AppointmentDate")
            oAppointment.Hours = AppointmentRow.Item("ScheduledHours")
            oAppointment.Note = AppointmentRow.Item("Note")
            oAppointment.Category = AppointmentRow.Item("Category")

            ' ToString on a DBNull value gives an empty string, so this test treats NULL and ''
            ' the same way.
            If AppointmentRow.Item("CustomerID").ToString() <> String.Empty Then

                Dim oCust As New CustomerItem
                oCust.CustomerID = AppointmentRow.Item("CustomerID")
                oCust.Company = AppointmentRow.Item("Company")
                oCust.FirstName = AppointmentRow.Item("FirstName")
                oCust.LastName = AppointmentRow.Item("LastName")
                oAppointment.Customer = oCust

            End If

            If AppointmentRow.Item("VehicleID").ToString <> String.Empty Then

                Dim oVehicle As New VehicleItem
                oVehicle.VehicleID = AppointmentRow.Item("VehicleID")
                oVehicle.Year = AppointmentRow.Item("VehicleYear")
                oVehicle.Make = AppointmentRow.Item("VehicleMake")
                oVehicle.Model = AppointmentRow.Item("VehicleModel")

                oAppointment.Vehicle = oVehicle

            End If


            lstAppointments.Add(oAppointment)

        Next

        Return lstAppointments

    End Function

    ''' <summary>
    ''' Counts the current location's appointments per calendar day from StartDate onward, in
    ''' ascending day order. CONVERT style 126 gives an ISO 8601 timestamp, and char(10) keeps only
    ''' its yyyy-mm-dd part, so every arrival on one day falls into a single group.
    ''' </summary>
    Public Overrides Function GetAppointmentsCountByDate(ByVal StartDate As Date) As List(Of KeyValuePair(Of Date, Integer))

        Dim Results As New List(Of KeyValuePair(Of Date, Integer))

        Dim Query As String = String.Empty
        Query += "          SELECT CONVERT(char(10), ARRIVAL_TIME,126) AS AppointmentDate, COUNT(ARRIVAL_TIME) As AppointmentCount"
        Query += "          FROM APPOINT"
        ' Comparing with >= against a date-only string includes arrivals from midnight of
        ' StartDate. GetAppointments uses a strict > instead.
        Query += "          WHERE COMPANY = '{0}' AND ARRIVAL_TIME >= '{1}'"
        Query += "          GROUP BY CONVERT(char(10), ARRIVAL_TIME,126)"
        Query += "          ORDER BY CONVERT(char(10), ARRIVAL_TIME,126) ASC"

        Query = String.Format(Query, GetLocationID, StartDate.ToString("yyyy-MM-dd"))

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(Query)

        For Each dr As DataRow In dt.Rows

            ' The day key arrives as yyyy-mm-dd text and is converted to Date when it is passed to
            ' the KeyValuePair constructor.
            Results.Add(New KeyValuePair(Of Date, Integer)(dr.Item("AppointmentDate"), dr.Item("AppointmentCount")))

        Next

        Return Results

    End Function

    ''' <summary>
    ''' Returns the current location's black-out dates in ascending order, as stored, including any
    ''' time of day.
    ''' </summary>
    Public Overrides Function GetBlackOutDates() As List(Of Date)

        Dim Results As New List(Of DateTime)

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT BlackOutDate FROM [BOT_LSP_BlackOut] WHERE LocationID = '{0}' ORDER BY BlackOutDate", GetLocationID))

        For Each dr As DataRow In dt.Rows()

            Results.Add(dr.Item("BlackOutDate"))

        Next

        Return Results

    End Function

    Public Overrides Function GetBotDbVersion() As Integer

        ' Sorting descending and taking TOP 1 yields the highest version number recorded in
        ' BOT_DbVersion.
        Return CInt(_DatabaseConnection.Scalar("SELECT TOP 1 VersionNumber FROM BOT_DbVersion ORDER BY VersionNumber DESC"))

    End Function

    Public Overrides Function GetCalendars() As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String))

        Return New List(Of KeyValuePair(Of String, String))

    End Function


    ''' <summary>
    ''' Lists all canned jobs not marked deleted, sorted by description. Jobs without a matching
    ''' class are kept with an empty category.
    ''' </summary>
    Public Overrides Function GetCannedJobs() As List(Of CannedJobItem)

        Dim Query As String = String.Empty
        Query += " 	SELECT PACK_NAME AS CannedJobID, PACK_DESC AS [Name], PACK_NOTES AS [Description],"
        Query += " 			CLASS.CLASS AS CategoryID, CLASS.DESCRIPTION AS Category"
        Query += " 	FROM CATPACKHD LEFT OUTER JOIN"
        Query += " 			CLASS ON CATPACKHD.PACK_CLASS = CLASS.DESC2CHAR "
        Query += " 	WHERE CATPACKHD.DELETED = 0 ORDER BY PACK_DESC"

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(Query))

    End Function



    ''' <summary>
    ''' Lists the non-deleted canned jobs attached to the estimate whose number equals
    ''' WorkOrder.WorkOrderID. DISTINCT collapses a package that appears on the estimate more than
    ''' once. ESTIMATE_NUMBER is the same in every row, so including it does not undo that.
    ''' </summary>
    Public Overrides Function GetCannedJobs(WorkOrder As WorkOrderItem) As List(Of CannedJobItem)

        Dim Query As String = String.Empty
        Query += "          SELECT  DISTINCT      CATPACKHD.PACK_NAME AS CannedJobID, CATPACKHD.PACK_DESC AS Name, CATPACKHD.PACK_NOTES AS Description, CLASS.CLASS AS CategoryID, "
        Query += "                                   CLASS.DESCRIPTION AS Category, ESTPACKAGE.ESTIMATE_NUMBER"
        Query += "          FROM            ESTPACKAGE INNER JOIN "
        Query += " 							CATPACKHD ON ESTPACKAGE.PACKAGE_PART_NUMBER = CATPACKHD.PACK_NAME LEFT OUTER JOIN"
        Query += "                                   CLASS ON CATPACKHD.PACK_CLASS = CLASS.DESC2CHAR"
        Query += "          WHERE        (CATPACKHD.DELETED = 0)  AND ESTPACKAGE.ESTIMATE_NUMBER = '{0}'  "
        Query += "          ORDER BY CATPACKHD.PACK_DESC"

        Query = String.Format(Query, Replace(WorkOrder.WorkOrderID, "'", "''"))

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(Query))

    End Function

    ''' <summary>
    ''' Shared by both GetCannedJobs overloads. Only the category columns are checked for NULL, and
    ''' DisplayName is set to the Name alone.
    ''' </summary>
    Private Function ParseCannedJobsDataTable(ByVal Results As DataTable) As List(Of CannedJobItem)

        Dim CannedJobs As New List(Of CannedJobItem)

        For Each dr As DataRow In Results.Rows

            Dim cji As New CannedJobItem
            cji.CannedJobID = dr.Item("CannedJobID")
            cji.Name = dr.Item("Name")
            cji.Description = dr.Item("Description")
            cji.CategoryID = Utilities.CheckDbNull(dr.Item("CategoryID"), String.Empty)
            cji.Category = Utilities.CheckDbNull(dr.Item("Category"), String.Empty)
            cji.DisplayName = cji.Name

            CannedJobs.Add(cji)

        Next

        Return CannedJobs

    End Function

    Public Overrides Function GetCategories() As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String))

        ' Selects the class code first and its description second, giving FillKeyValuePairList its
        ' two columns in that order, for enabled classes sorted by description.
        Dim Query As String = String.Empty
        Query += " SELECT Class AS CategoryID, Description"
        Query += " FROM Class"
        Query += " WHERE DISABLED = 0"
        Query += " ORDER By DESCRIPTION"

        Return _DatabaseConnection.FillKeyValuePairList(Query)
    End Function

    ''' <summary>
    ''' Returns Nothing when the ID is not numeric or when the query does not return exactly one
    ''' row. The IsNumeric test runs before the ID is formatted into the SQL. The returned item
    ''' keeps the caller's CustomerID string rather than the CUSTOMER_NUMBER read from the database.
    ''' </summary>
    Public Overrides Function GetCustomer(ByVal Customer As CustomerItem) As CustomerItem

        Dim oCust As CustomerItem = Nothing

        If IsNumeric(Customer.CustomerID) Then

            Dim Query As String = String.Empty
            Query += " SELECT        CUSTOMER_NUMBER AS CustID, ISNULL(FIRST_NAME, '') AS FirstName, ISNULL(LAST_NAME, '') AS LastName, "
            Query += " 				ISNULL(EMAILADDRESS, '') AS Email, '' As Company, "
            Query += " 				ISNULL(ADDRESS, '') AS Address, ISNULL(CITY, '') AS City, ISNULL(STATE, '') AS State, "
            Query += "                          ISNULL(ZIPCODE, '') As Zip"
            Query += " FROM            CUSTOMER  "
            Query += " WHERE CUSTOMER_NUMBER = '{0}'"
            Query = String.Format(Query, Customer.CustomerID)

            Dim dt As DataTable = _DatabaseConnection.FillDataTable(Query)

            ' No match and several matches both leave oCust as Nothing.
            If dt.Rows.Count = 1 Then

                Dim dr As DataRow = dt.Rows(0)

                oCust = New CustomerItem

                oCust.CustomerID = Customer.CustomerID
                oCust.Company = dr.Item("Company")
                oCust.FirstName = dr.Item("FirstName")
                oCust.LastName = dr.Item("LastName")
                oCust.Address = dr.Item("Address")
                oCust.City = dr.Item("City")
                oCust.State = dr.Item("State")
                oCust.Zip = dr.Item("Zip")

                oCust.Email = dr.Item("Email")

            End If

        End If

        Return oCust

    End Function

    ''' <summary>
    ''' Strips non-digits from the caller's PhoneNumber object in place, then searches only when
    ''' exactly 10 digits remain. For example, "(555) 123-4567" becomes "5551234567". Any other
    ''' length returns an empty list.
    ''' </summary>
    Public Overrides Function GetCustomersFromPhone(ByVal PhoneNumber As PhoneNumberItem, ByVal LimitToFirstFound As Boolean) As List(Of CustomerItem)

        Dim Customers As New List(Of CustomerItem)

        PhoneNumber.PhoneNumber = Utilities.RemoveNonNumeric(PhoneNumber.PhoneNumber)

        If PhoneNumber.PhoneNumber.Length = 10 Then

            Dim Query As String = String.Empty
            Query += " 			 DECLARE @PhoneNumber nvarchar(10) = '{0}'"
            Query += " 			 SELECT  CUSTOMER_NUMBER"
            Query += " 			 FROM Customer "
            Query += " 			 WHERE "
            ' Each stored number is area code, three-digit part and four-digit part joined
            ' together. If any part is NULL, the joined value is NULL under SQL Server's default
            ' null-concatenation setting, and that slot cannot match.
            Query += " 					(DAY_AREA_CODE + DAY_THREE + DAY_FOUR = @PhoneNumber) OR"
            Query += " 					(NIGHT_AREA_CODE + NIGHT_THREE + NIGHT_FOUR = @PhoneNumber) OR"
            Query += " 					(OTHER_AREA_CODE + OTHER_THREE + OTHER_FOUR = @PhoneNumber) "

            Query = String.Format(Query, PhoneNumber.PhoneNumber)

            Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(Query, PhoneNumber.PhoneNumber.toParam))

            For Each dr As DataRow In dt.Rows

                ' Each match is loaded again through GetCustomer. If that returns Nothing, the
                ' Nothing is added to the list unchanged.
                Customers.Add(GetCustomer(New CustomerItem(dr.Item("CUSTOMER_NUMBER"))))

                ' The query has no ORDER BY, so which customer counts as first is up to the
                ' database.
                If LimitToFirstFound = True Then Exit For

            Next

        End If

        Return Customers

    End Function


    ''' <summary>
    ''' Finds the vehicle's owner number in CAR and loads that customer. Returns Nothing when
    ''' Vehicle is Nothing, when no row is found, or when the number is not numeric.
    ''' </summary>
    Public Overrides Function GetCustomerFromVehicle(Vehicle As VehicleItem) As CustomerItem

        Dim c As CustomerItem = Nothing

        If Not Vehicle Is Nothing Then

            Dim Query As String = String.Empty
            Query += " SELECT        TOP (1) CUSTOMER_NUMBER FROM CAR WHERE CAR_NUMBER = '{0}' "

            Query = String.Format(Query, Replace(Vehicle.VehicleID, "'", "''"))

            Dim custid As String = _DatabaseConnection.Scalar(Query)

            If Not custid Is Nothing Then

                If IsNumeric(custid) Then


                    c = GetCustomer(New CustomerItem(custid))

                End If

            End If

        End If

        Return c

    End Function

    ''' <summary>
    ''' Builds one PhoneNumberItem for each non-blank Work, Home or Other number of the customer.
    ''' Each part is wrapped in ISNULL, so a missing part shortens the number instead of making it
    ''' NULL.
    ''' </summary>
    Public Overrides Function GetCustomerPhones(ByVal Customer As CustomerItem) As List(Of PhoneNumberItem)

        Dim PhoneNumbers As New List(Of PhoneNumberItem)

        Dim Query As String = String.Empty
        Query += " 	SELECT ISNULL(DAY_AREA_CODE, '') + ISNULL(DAY_THREE, '') + ISNULL(DAY_FOUR, '') AS [Work],"
        Query += " 			ISNULL(NIGHT_AREA_CODE, '') + ISNULL(NIGHT_THREE, '') + ISNULL(NIGHT_FOUR, '') AS [Home],"
        Query += " 			ISNULL(OTHER_AREA_CODE, '') + ISNULL(OTHER_THREE, '') + ISNULL(OTHER_FOUR, '') AS [Other]"
        Query += " 	FROM CUSTOMER"
        Query += " 	WHERE CUSTOMER_NUMBER = '{0}'"

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(Query, Replace(Customer.CustomerID, "'", "''")))

        If dt.Rows.Count > 0 Then

            ' The strings from GetPhoneDescriptions are used as column names here, so they must
            ' match the query aliases [Work], [Home] and [Other].
            For Each sPhoneType As String In Me.GetPhoneDescriptions

                If Not IsDBNull(dt.Rows(0).Item(sPhoneType)) AndAlso Not String.IsNullOrWhiteSpace(dt.Rows(0).Item(sPhoneType)) Then


                    Dim PhoneNumber As New PhoneNumberItem
                    ' PhoneID and PhoneType both hold the description string, for example "Home".
                    PhoneNumber.PhoneID = sPhoneType
                    PhoneNumber.PhoneType = sPhoneType

                    PhoneNumber.PhoneNumber = Utilities.RemoveNonNumeric(dt.Rows(0).Item(sPhoneType))

                    ' A phone is flagged for SMS when its type equals one of the two configured
                    ' mobile titles. If both settings name the same type, only IsPrimarySMS is
                    ' set, because of the ElseIf.
                    If PhoneNumber.PhoneType = Settings("BOT.MessageManager.sMobileTitle1") Then

                        PhoneNumber.IsPrimarySMS = True

                    ElseIf PhoneNumber.PhoneType = Settings("BOT.MessageManager.sMobileTitle2") Then

                        PhoneNumber.IsSecondarySMS = True

                    End If

                    PhoneNumbers.Add(PhoneNumber)

                End If

            Next


        End If

        Return PhoneNumbers

    End Function

    ''' <summary>
    ''' Finds customers whose "LAST_NAME, FIRST_NAME" text starts with SearchText. For example,
    ''' "Lee, J" matches last name Lee with any first name beginning with J. A customer with either
    ''' name NULL produces a NULL combined value and is never found.
    ''' </summary>
    Public Overrides Function GetCustomers(ByVal SearchText As String) As List(Of CustomerItem)
        Dim Customers As New List(Of CustomerItem)

        Dim Query As String = " DECLARE @SearchText nvarchar(255)"

        ' The % is placed after the inserted text, so the LIKE match is by prefix.
        Query += " SET @SearchText = '{0}%'"

        Query += " SELECT        CUSTOMER_NUMBER AS CustomerID, ISNULL(FIRST_NAME, '') AS FirstName, ISNULL(LAST_NAME, '') AS LastName, "
        Query += " 				ISNULL(EMAILADDRESS, '') AS Email, '' As Company, "
        Query += " 				ISNULL(ADDRESS, '') AS Address, ISNULL(CITY, '') AS City, ISNULL(STATE, '') AS State, "
        Query += "                          ISNULL(ZIPCODE, '') As Zip"
        Query += " FROM            CUSTOMER  "
        Query += " WHERE (CUSTOMER.LAST_NAME + ', ' + CUSTOMER.FIRST_NAME LIKE @Searchtext)"

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(Query, Utilities.Parameter(SearchText)))

        For Each dr As DataRow In dt.Rows

            Dim c As New CustomerItem
            c.CustomerID = dr.Item("CustomerID")
            c.Company = dr.Item("Company")
            c.FirstName = dr.Item("FirstName")
            c.LastName = dr.Item("LastName")
            c.Address = dr.Item("Address")
            c.City = dr.Item("City")
            c.State = dr.Item("State")
            c.Zip = dr.Item("Zip")
            c.Email = dr.Item("Email")

            Customers.Add(c)

        Next

        Return Customers

    End Function

    ''' <summary>
    ''' Lists the current location's employees with a non-empty name, sorted by name, leaving out
    ''' anyone whose certificate is marked EXPIRED. The INNER JOIN drops mechanics whose
    ''' EMPLOYEE_TYPE has no EMPLTYPES row.
    ''' </summary>
    Public Overrides Function GetEmployees() As List(Of EmployeeItem)
        Dim Employees As New List(Of EmployeeItem)

        Dim Query As String = String.Empty
        Query += "          SELECT        MECHANIC.MECHANIC_NUMBER AS EmployeeID, EMPLTYPES.DESCRIPTION, MECHANIC.MECHANIC_NAME AS EmployeeName"
        Query += "          FROM            MECHANIC INNER JOIN"
        Query += "                                   EMPLTYPES ON MECHANIC.EMPLOYEE_TYPE = EMPLTYPES.TYPE_CODE"
        Query += " WHERE HOME_SHOP = '{0}' AND "
        ' The explicit IS NULL test is needed because <> 'EXPIRED' is not true for a NULL
        ' certificate, and those employees would otherwise be dropped.
        Query += " 		(CERTIFICATE_NUMBER <> 'EXPIRED' or CERTIFICATE_NUMBER is null) AND "
        Query += " 		(MECHANIC_NAME <> '')"
        Query += " ORDER BY MECHANIC.MECHANIC_NAME"

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(Query, GetLocationID))

        For Each dr As DataRow In dt.Rows()

            Dim e As New EmployeeItem
            e.Name = dr.Item("EmployeeName")
            e.EmployeeID = dr.Item("EmployeeID")
            Employees.Add(e)
        Next

        Return Employees

    End Function

    ''' <summary>
    ''' Returns the most recent lube-sticker selection for the vehicle, by DatePerformed. Returns
    ''' Nothing when Vehicle is Nothing, its ID is blank, or no row exists.
    ''' </summary>
    Public Overrides Function GetLubeStickerSelection(ByVal Vehicle As VehicleItem) As LubeStickerItem

        Dim oResult As LubeStickerItem = Nothing

        If Not Vehicle Is Nothing AndAlso Not String.IsNullOrWhiteSpace(Vehicle.VehicleID) Then
            Dim Query As String = " SELECT TOP 1 * FROM BOT_LSP_Selection WHERE VehicleID = '{0}' ORDER BY DatePerformed DESC "
            Query = String.Format(Query, Replace(Vehicle.VehicleID, "'", "''"))

            Dim dt As DataTable = _DatabaseConnection.FillDataTable(Query)
            If dt.Rows.Count = 1 Then
                oResult = New LubeStickerItem
                oResult.Interval.AddDays = dt.Rows(0).Item("AddDays")
                oResult.Interval.AddOdometer = dt.Rows(0).Item("AddOdom")
                oResult.Viscosity = Utilities.CheckDbNull(dt.Rows(0).Item("OilViscosity"), String.Empty)
                ' A NULL OilType is shown as "Custom Interval", and a NULL viscosity becomes an
                ' empty string. AddDays and AddOdom are assigned directly.
                oResult.Interval.Description = Utilities.CheckDbNull(dt.Rows(0).Item("OilType"), "Custom Interval")
            End If
        End If

        Return oResult

    End Function

    ''' <summary>
    ''' Returns Home, Work and Other in that fixed order. GetCustomerPhones uses each one as a
    ''' column alias, so a new entry needs a matching column in its query.
    ''' </summary>
    Public Overrides Function GetPhoneDescriptions() As List(Of String)

        Dim Results As New List(Of String)

        For Each sDescription As String In {"Home", "Work", "Other"}

            Results.Add(sDescription)

        Next

        Return Results

    End Function

    Public Overrides Function GetRecommendations(ByVal Vehicle As VehicleItem) As List(Of RecommendationItem)

        Return New List(Of RecommendationItem)

    End Function

End Class
