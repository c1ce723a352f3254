' Reads and updates a shop's scheduling, customer, vehicle, employee and canned-job data by
' building SQL text, running it through the shared _DatabaseConnection, and copying the result
' rows into item objects. Queries for appointments, appointment counts, blackout dates and
' employees are scoped to the current location through GetLocationID; the customer, canned-job and
' category queries are not. The appointment overloads share ParseAppointmentsDataTable, and
' GetCannedJobs and its WorkOrder overload share ParseCannedJobsDataTable. Phone and vehicle
' lookups first find only a customer number and then call GetCustomer for the full record.
' GetCustomerPhones uses the names from GetPhoneDescriptions as result column names, so the two
' have to stay in step.
Imports EvdaTo.Utilities
Imports EvdaTo.Extensions
Imports System.Data.SqlClient

Partial Public Class ShopManagementVast
    Inherits ShopManagement

    ''' <summary>
    ''' Removes the blackout entries for one calendar day at the current location, whatever time of
    ''' day they were stored with.
    ''' </summary>
    Public Overrides Sub DeleteBlackOutDate(BlackOutDate As Date)
        ' Both sides are cast to DATE, so a stored value of that day at 14:30 matches a
        ' BlackOutDate argument of that day at 08:00. Every row on that day for the location is
        ' deleted, not just the first.
        _DatabaseConnection.Execute(String.Format("DELETE FROM [BOT_LSP_BlackOut] WHERE CAST(BlackOutDate AS DATE) = CAST('{0}' AS DATE) AND LocationID = '{1}' ", BlackOutDate.Date.ToString("yyyy-MM-dd"), GetLocationID))
    End Sub

    Public Overrides Sub DeleteRecommendation(Recommendation As RecommendationItem)

    End Sub

    Public Overrides Sub DeleteTextMessageTemplate(TemplateID As String)
        ' Single quotes in TemplateID are doubled, so an ID such as A'B is sent as 'A''B' and
        ' stays inside the string literal.
        Dim SQL As String = "DELETE FROM BOT_Text_Template WHERE TemplateID = '" & Replace(TemplateID, "'", "''") & "'"
        _DatabaseConnection.Execute(SQL)
    End Sub

    ''' <summary>
    ''' Builds one AdvancedScheduleItem per schedule row, with its canned job filled in from the
    ''' joined CATPACKHD and CLASS data.
    ''' </summary>
    Public Overrides Function GetAdvancedSchedules() As List(Of AdvancedScheduleItem)
        Dim ReturnList As New List(Of AdvancedScheduleItem)
        Dim SQL As String = String.Empty
        SQL &= "          	SELECT BOT_LSP_AdvSched.AdvSchedId, PACK_NAME AS CannedJobID, PACK_DESC AS [Name], PACK_NOTES AS [Description],"
        SQL &= "          			CLASS.CLASS AS CategoryID, CLASS.Description AS Category, BOT_LSP_AdvSched.AutoAddRec, "
        SQL &= "                     BOT_LSP_AdvSched.AutoAddAppt, BOT_LSP_AdvSched.OdoInterval, BOT_LSP_AdvSched.DaysInterval, BOT_LSP_AdvSched.RecText, BOT_LSP_AdvSched.ApptLaborHrs, "
        SQL &= "                     BOT_LSP_AdvSched.DeleteOldRec"
        SQL &= "          	FROM	BOT_LSP_AdvSched INNER JOIN	"
        ' The INNER JOIN drops any schedule whose CannedJobID has no CATPACKHD row. The LEFT OUTER
        ' JOIN keeps jobs that have no matching CLASS row.
        SQL &= " 					CATPACKHD ON BOT_LSP_AdvSched.CannedJobID = CATPACKHD.PACK_NAME LEFT OUTER JOIN"
        SQL &= "          			CLASS ON CATPACKHD.PACK_CLASS = CLASS.DESC2CHAR  "
        ' This filters on DISABLED, while GetCannedJobs filters on DELETED, so the two lists can
        ' contain different jobs.
        SQL &= "          	WHERE CATPACKHD.DISABLED = 0 ORDER BY PACK_DESC"
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each dr As DataRow In Results.Rows
            Dim NewItem As New AdvancedScheduleItem
            NewItem.AdvancedScheduleID = dr("AdvSchedID")
            NewItem.AutoAddRecommendation = dr("AutoAddRec")
            NewItem.AutoAddAppointment = dr("AutoAddAppt")
            NewItem.LaborHours = dr("ApptLaborHrs")
            NewItem.Recommendation = dr("RecText")
            NewItem.OdometerInterval = dr("OdoInterval")
            NewItem.DaysInterval = dr("DaysInterval")
            NewItem.CannedJob.CannedJobID = dr("CannedJobID")
            NewItem.CannedJob.Name = dr("Name")
            NewItem.CannedJob.Description = dr("Description")
            ' Only the CLASS columns can be DBNull here, because of the outer join, so only they
            ' go through CheckDbNull.
            NewItem.CannedJob.CategoryID = CheckDbNull(dr("CategoryID"), String.Empty)
            NewItem.CannedJob.Category = CheckDbNull(dr("Category"), String.Empty)
            ' Unlike ParseCannedJobsDataTable, which uses the name alone, this combines name and
            ' description, for example "Oil Change - Full synthetic".
            NewItem.CannedJob.DisplayName = NewItem.CannedJob.Name & " - " & NewItem.CannedJob.Description
            ReturnList.Add(NewItem)
        Next
        Return ReturnList
    End Function

    Public Overrides Function GetAppointments(Customer As CustomerItem) As List(Of AppointmentItem)
        ' Passing a fixed early start date makes this overload return the customer's appointments
        ' from any date.
        Return GetAppointments(Customer, New Date(1970, 1, 1))
    End Function
    Public Overrides Function GetAppointments(Customer As CustomerItem, StartDate As Date) As List(Of AppointmentItem)
        Dim SQL As String = String.Empty
        SQL &= " SELECT        ESTMTEHDR.ESTIMATE_NUMBER AS AppointmentID, ISNULL(ESTMTEHDR.CUSTOMER_NUMBER, 0) AS CustomerID, ISNULL(ESTMTEHDR.CAR_NUMBER, 0) AS VehicleID, APPOINT.ARRIVAL_TIME AS AppointmentDate, "
        ' The scheduled length comes from the arrival and completion times. An 8:00 arrival with a
        ' 9:30 completion gives 90 minutes, and 90 / 60 gives 1.5 hours.
        SQL &= " 						 CAST(DATEDIFF(MINUTE, ARRIVAL_TIME, COMPLETE_TIME) AS decimal(9,2)) / 60 AS ScheduledHours,"
        SQL &= "                          ISNULL(ESTMTEHDR.CAR_YEAR, '') AS VehicleYear, ISNULL(ESTMTEHDR.MAKE, '') AS VehicleMake, ISNULL(ESTMTEHDR.MODEL, '') AS VehicleModel, ISNULL(ESTMTEHDR.FIRST_NAME, '') AS FirstName, "
        SQL &= "                          ISNULL(ESTMTEHDR.LAST_NAME, '') AS LastName, '' AS Company, APPOINT.WORK_TYPE AS Note, APPOINT.WORK_TYPE AS Category"
        SQL &= " FROM            ESTMTEHDR INNER JOIN"
        SQL &= "                          APPOINT ON ESTMTEHDR.COMPANY = APPOINT.COMPANY AND ESTMTEHDR.ESTIMATE_NUMBER = APPOINT.ESTIMATE_NUMBER"
        ' Only the yyyy-MM-dd part of StartDate is sent, and the comparison is strictly greater
        ' than midnight. Appointments arriving at exactly midnight on StartDate are therefore
        ' excluded, and those at any later time that day are included.
        SQL &= " WHERE ESTMTEHDR.COMPANY = '{0}' AND ESTMTEHDR.CUSTOMER_NUMBER = '{1}' AND ARRIVAL_TIME > '{2} 0:0:0' "
        Return ParseAppointmentsDataTable(_DatabaseConnection.FillDataTable(String.Format(SQL, GetLocationID, Replace(Customer.CustomerID, "'", "''"), StartDate.ToString("yyyy-MM-dd"))))
    End Function

    ''' <summary>
    ''' This uses the same column list as the customer overload, but it covers every customer at
    ''' this location within the date range.
    ''' </summary>
    Public Overrides Function GetAppointments(StartDate As Date, EndDate As Date) As List(Of AppointmentItem)
        Dim SQL As String = String.Empty
        SQL &= " SELECT        ESTMTEHDR.ESTIMATE_NUMBER AS AppointmentID, ISNULL(ESTMTEHDR.CUSTOMER_NUMBER, 0) AS CustomerID, ISNULL(ESTMTEHDR.CAR_NUMBER, 0) AS VehicleID, APPOINT.ARRIVAL_TIME AS AppointmentDate, "
        SQL &= " 						 CAST(DATEDIFF(MINUTE, ARRIVAL_TIME, COMPLETE_TIME) AS decimal(9,2)) / 60 AS ScheduledHours,"
        SQL &= "                          ISNULL(ESTMTEHDR.CAR_YEAR, '') AS VehicleYear, ISNULL(ESTMTEHDR.MAKE, '') AS VehicleMake, ISNULL(ESTMTEHDR.MODEL, '') AS VehicleModel, ISNULL(ESTMTEHDR.FIRST_NAME, '') AS FirstName, "
        SQL &= "                          ISNULL(ESTMTEHDR.LAST_NAME, '') AS LastName, '' AS Company, APPOINT.WORK_TYPE AS Note, APPOINT.WORK_TYPE AS Category"
        SQL &= " FROM            ESTMTEHDR INNER JOIN"
        SQL &= "                          APPOINT ON ESTMTEHDR.COMPANY = APPOINT.COMPANY AND ESTMTEHDR.ESTIMATE_NUMBER = APPOINT.ESTIMATE_NUMBER"
        ' BETWEEN includes both ends, through 23:59:59 on EndDate. Times on both dates are ignored.
        SQL &= " WHERE ESTMTEHDR.COMPANY = '{0}' AND ARRIVAL_TIME BETWEEN '{1} 0:0:0' AND '{2} 23:59:59'"
        Return ParseAppointmentsDataTable(_DatabaseConnection.FillDataTable(String.Format(SQL, GetLocationID, StartDate.ToString("yyyy-MM-dd"), EndDate.ToString("yyyy-MM-dd"))))
    End Function

    ''' <summary>
    ''' Maps appointment rows into AppointmentItem objects. It expects the column aliases produced
    ''' by both GetAppointments queries.
    ''' </summary>
    Private Function ParseAppointmentsDataTable(Results As DataTable) As List(Of AppointmentItem)
        Dim AppointmentList As New List(Of AppointmentItem)
        For Each dr As DataRow In Results.Rows
            Dim NewAppt As New AppointmentItem
            NewAppt.AppointmentID = dr("AppointmentID")
            NewAppt.AppointmentDate = dr("AppointmentDate")
            NewAppt.Hours = dr("ScheduledHours")
            NewAppt.Note = dr("Note")
            NewAppt.Category = dr("Category")
            ' Both queries wrap CUSTOMER_NUMBER and CAR_NUMBER in ISNULL(…, 0), so a missing ID
            ' arrives as 0, not DBNull. This check therefore skips only an ID stored as an empty
            ' string, and a 0 ID still produces a CustomerItem.
            If dr("CustomerID").ToString <> String.Empty Then
                Dim NewCust As New CustomerItem
                NewCust.CustomerID = dr("CustomerID")
                NewCust.Company = dr("Company")
                NewCust.FirstName = dr("FirstName")
                NewCust.LastName = dr("LastName")
                NewAppt.Customer = NewCust
            End If
            ' This vehicle check follows the same rule as the customer check, so a missing
            ' CAR_NUMBER yields a VehicleItem whose ID is 0.
            If dr("VehicleID").ToString <> String.Empty Then
                Dim NewVehicle As New VehicleItem
                NewVehicle.VehicleID = dr("VehicleID")
                NewVehicle.Year = dr("VehicleYear")
                NewVehicle.Make = dr("VehicleMake")
                NewVehicle.Model = dr("VehicleModel")
                NewAppt.Vehicle = NewVehicle
            End If
            AppointmentList.Add(NewAppt)
        Next
        Return AppointmentList
    End Function

    ''' <summary>
    ''' Returns one date-and-count pair per day that has appointments, ascending from StartDate.
    ''' Days without appointments get no entry.
    ''' </summary>
    Public Overrides Function GetAppointmentsCountByDate(StartDate As Date) As List(Of KeyValuePair(Of Date, Integer))
        Dim ReturnList As New List(Of KeyValuePair(Of Date, Integer))
        Dim SQL As String = String.Empty
        ' Style 126 is ISO 8601, and char(10) keeps just the yyyy-mm-dd part, so grouping is by
        ' calendar day. Arrivals at 9:00 and 14:30 on the same day become one row with a count of
        ' 2.
        SQL &= "          SELECT CONVERT(char(10), ARRIVAL_TIME,126) AS AppointmentDate, COUNT(ARRIVAL_TIME) As AppointmentCount"
        SQL &= "          FROM APPOINT"
        ' A date-only string compares as midnight, so every appointment on StartDate itself is
        ' included.
        SQL &= "          WHERE COMPANY = '{0}' AND ARRIVAL_TIME >= '{1}'"
        SQL &= "          GROUP BY CONVERT(char(10), ARRIVAL_TIME,126)"
        SQL &= "          ORDER BY CONVERT(char(10), ARRIVAL_TIME,126) ASC"
        SQL = String.Format(SQL, GetLocationID, StartDate.ToString("yyyy-MM-dd"))
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each dr As DataRow In Results.Rows
            ' The day arrives as yyyy-mm-dd text and is converted implicitly to Date when the pair
            ' is built.
            ReturnList.Add(New KeyValuePair(Of Date, Integer)(dr("AppointmentDate"), dr("AppointmentCount")))
        Next
        Return ReturnList
    End Function

    ''' <summary>
    ''' Returns the current location's blackout dates in ascending order, as stored, including any
    ''' time part.
    ''' </summary>
    Public Overrides Function GetBlackOutDates() As List(Of Date)
        Dim ReturnList As New List(Of Date)
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT BlackOutDate FROM [BOT_LSP_BlackOut] WHERE LocationID = '{0}' ORDER BY BlackOutDate", GetLocationID))
        For Each dr As DataRow In Results.Rows
            ReturnList.Add(dr("BlackOutDate"))
        Next
        Return ReturnList
    End Function

    ''' <summary>
    ''' Takes the highest VersionNumber in BOT_DbVersion, not the most recently inserted row.
    ''' </summary>
    Public Overrides Function GetBotDbVersion() As Integer
        Return _DatabaseConnection.Scalar("SELECT TOP 1 VersionNumber FROM BOT_DbVersion ORDER BY VersionNumber DESC")
    End Function

    Public Overrides Function GetCalendars() As List(Of KeyValuePair(Of String, String))
        Return New List(Of KeyValuePair(Of String, String))
    End Function

    Public Overrides Function GetCannedJobs() As List(Of CannedJobItem)
        Dim SQL As String = String.Empty
        SQL &= " 	SELECT PACK_NAME AS CannedJobID, PACK_DESC AS [Name], PACK_NOTES AS [Description],"
        SQL &= " 			CLASS.CLASS AS CategoryID, CLASS.DESCRIPTION AS Category"
        SQL &= " 	FROM CATPACKHD LEFT OUTER JOIN"
        SQL &= " 			CLASS ON CATPACKHD.PACK_CLASS = CLASS.DESC2CHAR "
        ' Jobs with no matching CLASS row are kept, and their category fields come back as DBNull
        ' for the parser to handle.
        SQL &= " 	WHERE CATPACKHD.DELETED = 0 ORDER BY PACK_DESC"
        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

    ''' <summary>
    ''' Lists the canned jobs attached to one work order, matching WorkOrderID against the estimate
    ''' number in ESTPACKAGE.
    ''' </summary>
    Public Overrides Function GetCannedJobs(WorkOrder As WorkOrderItem) As List(Of CannedJobItem)
        Dim SQL As String = String.Empty
        ' ESTIMATE_NUMBER is fixed by the WHERE clause, so DISTINCT collapses a job added several
        ' times to the same estimate into one row.
        SQL &= "          SELECT  DISTINCT      CATPACKHD.PACK_NAME AS CannedJobID, CATPACKHD.PACK_DESC AS Name, CATPACKHD.PACK_NOTES AS Description, CLASS.CLASS AS CategoryID, "
        SQL &= "                                   CLASS.DESCRIPTION AS Category, ESTPACKAGE.ESTIMATE_NUMBER"
        SQL &= "          FROM            ESTPACKAGE INNER JOIN "
        SQL &= " 							CATPACKHD ON ESTPACKAGE.PACKAGE_PART_NUMBER = CATPACKHD.PACK_NAME LEFT OUTER JOIN"
        SQL &= "                                   CLASS ON CATPACKHD.PACK_CLASS = CLASS.DESC2CHAR"
        SQL &= "          WHERE        (CATPACKHD.DELETED = 0)  AND ESTPACKAGE.ESTIMATE_NUMBER = '{0}'  "
        SQL &= "          ORDER BY CATPACKHD.PACK_DESC"
        SQL = String.Format(SQL, Replace(WorkOrder.WorkOrderID, "'", "''"))
        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

    ''' <summary>
    ''' Shared by both GetCannedJobs overloads. Only CategoryID and Category can be DBNull, because
    ''' they come from the outer join.
    ''' </summary>
    Private Function ParseCannedJobsDataTable(Results As DataTable) As List(Of CannedJobItem)
        Dim ReturnList As New List(Of CannedJobItem)
        For Each dr As DataRow In Results.Rows
            Dim NewItem As New CannedJobItem
            NewItem.CannedJobID = dr("CannedJobID")
            NewItem.Name = dr("Name")
            NewItem.Description = dr("Description")
            NewItem.CategoryID = CheckDbNull(dr("CategoryID"), String.Empty)
            NewItem.Category = CheckDbNull(dr("Category"), String.Empty)
            NewItem.DisplayName = NewItem.Name
            ReturnList.Add(NewItem)
        Next
        Return ReturnList
    End Function

    ''' <summary>
    ''' Returns only categories that are not disabled, ordered by description, with CategoryID as
    ''' the first column and Description as the second.
    ''' </summary>
    Public Overrides Function GetCategories() As List(Of KeyValuePair(Of String, String))
        Dim SQL As String = String.Empty
        SQL &= " SELECT Class AS CategoryID, Description"
        SQL &= " FROM Class"
        SQL &= " WHERE DISABLED = 0"
        SQL &= " ORDER By DESCRIPTION"
        Return _DatabaseConnection.FillKeyValuePairList(SQL)
    End Function
    ''' <summary>
    ''' Returns Nothing unless CustomerID is numeric and exactly one CUSTOMER row matches. Callers
    ''' such as GetCustomersFromPhone and GetCustomerFromVehicle pass that Nothing on.
    ''' </summary>
    Public Overrides Function GetCustomer(Customer As CustomerItem) As CustomerItem
        Dim ReturnItem As CustomerItem = Nothing
        ' A non-numeric ID, such as an empty string, returns Nothing without running any query.
        If IsNumeric(Customer.CustomerID) Then
            Dim SQL As String = String.Empty
            SQL &= " SELECT        CUSTOMER_NUMBER AS CustID, ISNULL(FIRST_NAME, '') AS FirstName, ISNULL(LAST_NAME, '') AS LastName, "
            SQL &= " 				ISNULL(EMAILADDRESS, '') AS Email, '' As Company, "
            SQL &= " 				ISNULL(ADDRESS, '') AS Address, ISNULL(CITY, '') AS City, ISNULL(STATE, '') AS State, "
            SQL &= "                          ISNULL(ZIPCODE, '') As Zip"
            SQL &= " FROM            CUSTOMER  "
            SQL &= " WHERE CUSTOMER_NUMBER = '{0}'"
            SQL = String.Format(SQL, Customer.CustomerID)
            Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
            ' Zero rows, or more than one row for the same number, both leave the result as
            ' Nothing.
            If Results.Rows.Count = 1 Then
                Dim dr As DataRow = Results.Rows(0)
                ReturnItem = New CustomerItem
                ' The ID is copied from the argument, not from the CustID column, and each text
                ' column is ISNULL-wrapped so none of these assignments meets DBNull.
                ReturnItem.CustomerID = Customer.CustomerID
                ReturnItem.Company = dr("Company")
                ReturnItem.FirstName = dr("FirstName")
                ReturnItem.LastName = dr("LastName")
                ReturnItem.Address = dr("Address")
                ReturnItem.City = dr("City")
                ReturnItem.State = dr("State")
                ReturnItem.Zip = dr("Zip")
                ReturnItem.Email = dr("Email")
            End If
        End If
        Return ReturnItem
    End Function

    ''' <summary>
    ''' Finds customers whose work, home or other phone, built from three stored parts, equals the
    ''' given ten digits.
    ''' </summary>
    Public Overrides Function GetCustomersFromPhone(PhoneNumber As PhoneNumberItem, LimitToFirstFound As Boolean) As List(Of CustomerItem)
        Dim ReturnList As New List(Of CustomerItem)
        ' This overwrites the caller's PhoneNumberItem, so the caller sees the stripped value
        ' after the call. For example, (555) 123-4567 becomes 5551234567.
        PhoneNumber.PhoneNumber = RemoveNonNumeric(PhoneNumber.PhoneNumber)
        ' Any other length, such as seven digits without an area code or eleven with a leading 1,
        ' returns an empty list without querying.
        If PhoneNumber.PhoneNumber.Length = 10 Then
            Dim SQL As String = String.Empty
            SQL &= " 			 DECLARE @PhoneNumber nvarchar(10) = '{0}'"
            SQL &= " 			 SELECT  CUSTOMER_NUMBER"
            SQL &= " 			 FROM Customer "
            SQL &= " 			 WHERE "
            SQL &= " 					(DAY_AREA_CODE + DAY_THREE + DAY_FOUR = @PhoneNumber) OR"
            SQL &= " 					(NIGHT_AREA_CODE + NIGHT_THREE + NIGHT_FOUR = @PhoneNumber) OR"
            SQL &= " 					(OTHER_AREA_CODE + OTHER_THREE + OTHER_FOUR = @PhoneNumber) "
            SQL = String.Format(SQL, PhoneNumber.PhoneNumber)
            Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, PhoneNumber.PhoneNumber.toParam))
            For Each dr As DataRow In Results.Rows
                ' Each match is loaded again through GetCustomer. If that returns Nothing, Nothing
                ' is added to the list as it is.
                ReturnList.Add(GetCustomer(New CustomerItem(dr("CUSTOMER_NUMBER"))))
                ' With LimitToFirstFound set, the loop stops after the first row, so the list
                ' holds at most one entry.
                If LimitToFirstFound Then
                    Exit For
                End If
            Next
        End If
        Return ReturnList
    End Function

    ''' <summary>
    ''' Returns Nothing when Vehicle is Nothing, when no CAR row matches, or when the owner number
    ''' is not numeric.
    ''' </summary>
    Public Overrides Function GetCustomerFromVehicle(Vehicle As VehicleItem) As CustomerItem
        Dim ReturnItem As CustomerItem = Nothing
        If Vehicle IsNot Nothing Then
            Dim SQL As String = String.Empty
            SQL &= " SELECT        TOP (1) CUSTOMER_NUMBER FROM CAR WHERE CAR_NUMBER = '{0}' "
            SQL = String.Format(SQL, Replace(Vehicle.VehicleID, "'", "''"))
            Dim CustID As String = _DatabaseConnection.Scalar(SQL)
            ' The Nothing test comes before IsNumeric, so a missing owner never reaches
            ' GetCustomer.
            If CustID IsNot Nothing Then
                If IsNumeric(CustID) Then
                    ReturnItem = GetCustomer(New CustomerItem(CustID))
                End If
            End If
        End If
        Return ReturnItem
    End Function

    ''' <summary>
    ''' Builds one PhoneNumberItem for each non-blank phone in the customer's first matching row,
    ''' each labelled with its column name.
    ''' </summary>
    Public Overrides Function GetCustomerPhones(Customer As CustomerItem) As List(Of PhoneNumberItem)
        Dim ReturnList As New List(Of PhoneNumberItem)
        Dim SQL As String = String.Empty
        ' Each part is ISNULL-wrapped, so a partly filled number still concatenates, and a wholly
        ' missing one becomes an empty string instead of NULL.
        SQL &= " 	SELECT ISNULL(DAY_AREA_CODE, '') + ISNULL(DAY_THREE, '') + ISNULL(DAY_FOUR, '') AS [Work],"
        SQL &= " 			ISNULL(NIGHT_AREA_CODE, '') + ISNULL(NIGHT_THREE, '') + ISNULL(NIGHT_FOUR, '') AS [Home],"
        SQL &= " 			ISNULL(OTHER_AREA_CODE, '') + ISNULL(OTHER_THREE, '') + ISNULL(OTHER_FOUR, '') AS [Other]"
        SQL &= " 	FROM CUSTOMER"
        SQL &= " 	WHERE CUSTOMER_NUMBER = '{0}'"
        SQL = String.Format(SQL, Replace(Customer.CustomerID, "'", "''"))
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If Results.Rows.Count > 0 Then
            ' The strings Home, Work and Other from GetPhoneDescriptions are used as column names
            ' here. Renaming an alias or a description breaks the lookup, and the list order sets
            ' the order of the result.
            For Each PhoneDesc As String In GetPhoneDescriptions()
                If Not IsDBNull(Results.Rows(0)(PhoneDesc)) Then
                    ' An empty concatenation from wholly missing parts is skipped here.
                    If Not String.IsNullOrWhiteSpace(Results.Rows(0)(PhoneDesc)) Then
                        Dim NewPhoneNumber As New PhoneNumberItem
                        NewPhoneNumber.PhoneID = PhoneDesc
                        NewPhoneNumber.PhoneType = PhoneDesc
                        NewPhoneNumber.PhoneNumber = RemoveNonNumeric(Results.Rows(0)(PhoneDesc))
                        ' The type label is compared with the two mobile-title settings. Because
                        ' of ElseIf, a phone is flagged as primary or secondary SMS, never both.
                        If NewPhoneNumber.PhoneType = Settings().Item("BOT.MessageManager.sMobileTitle1") Then
                            NewPhoneNumber.IsPrimarySMS = True
                        ElseIf NewPhoneNumber.PhoneType = Settings().Item("BOT.MessageManager.sMobileTitle2") Then
                            NewPhoneNumber.IsSecondarySMS = True
                        End If
                        ReturnList.Add(NewPhoneNumber)
                    End If
                End If
            Next
        End If
        Return ReturnList
    End Function

    ''' <summary>
    ''' Prefix search on the text "LAST_NAME, FIRST_NAME", so a search for Ab matches customers
    ''' whose last name starts with Ab.
    ''' </summary>
    Public Overrides Function GetCustomers(SearchText As String) As List(Of CustomerItem)
        Dim ReturnList As New List(Of CustomerItem)
        Dim SQL As String = " DECLARE @SearchText nvarchar(255)"
        ' The trailing % turns the LIKE into a starts-with match.
        SQL &= " SET @SearchText = '{0}%'"
        SQL &= " SELECT        CUSTOMER_NUMBER AS CustomerID, ISNULL(FIRST_NAME, '') AS FirstName, ISNULL(LAST_NAME, '') AS LastName, "
        SQL &= " 				ISNULL(EMAILADDRESS, '') AS Email, '' As Company, "
        SQL &= " 				ISNULL(ADDRESS, '') AS Address, ISNULL(CITY, '') AS City, ISNULL(STATE, '') AS State, "
        SQL &= "                          ISNULL(ZIPCODE, '') As Zip"
        SQL &= " FROM            CUSTOMER  "
        ' Under SQL Server's default handling of NULL in + concatenation, a customer with a NULL
        ' first or last name yields NULL here and is never matched.
        SQL &= " WHERE (CUSTOMER.LAST_NAME + ', ' + CUSTOMER.FIRST_NAME LIKE @Searchtext)"
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, Parameter(SearchText)))
        For Each dr As DataRow In Results.Rows
            Dim NewItem As New CustomerItem
            NewItem.CustomerID = dr("CustomerID")
            NewItem.Company = dr("Company")
            NewItem.FirstName = dr("FirstName")
            NewItem.LastName = dr("LastName")
            NewItem.Address = dr("Address")
            NewItem.City = dr("City")
            NewItem.State = dr("State")
            NewItem.Zip = dr("Zip")
            NewItem.Email = dr("Email")
            ReturnList.Add(NewItem)
        Next
        Return ReturnList
    End Function

    ''' <summary>
    ''' Lists the mechanics whose home shop is the current location, ordered by name, keeping only
    ''' the name and ID.
    ''' </summary>
    Public Overrides Function GetEmployees() As List(Of EmployeeItem)
        Dim ReturnList As New List(Of EmployeeItem)
        Dim SQL As String = String.Empty
        SQL &= "          SELECT        MECHANIC.MECHANIC_NUMBER AS EmployeeID, EMPLTYPES.DESCRIPTION, MECHANIC.MECHANIC_NAME AS EmployeeName"
        SQL &= "          FROM            MECHANIC INNER JOIN"
        SQL &= "                                   EMPLTYPES ON MECHANIC.EMPLOYEE_TYPE = EMPLTYPES.TYPE_CODE"
        SQL &= " WHERE HOME_SHOP = '{0}' AND "
        ' The explicit IS NULL keeps mechanics with no certificate, because NULL <> 'EXPIRED' is
        ' not true in SQL.
        SQL &= " 		(CERTIFICATE_NUMBER <> 'EXPIRED' or CERTIFICATE_NUMBER is null) AND "
        ' This drops both empty and NULL names, because NULL <> '' is not true either.
        SQL &= " 		(MECHANIC_NAME <> '')"
        SQL &= " ORDER BY MECHANIC.MECHANIC_NAME"
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, GetLocationID))
        For Each dr As DataRow In Results.Rows
            Dim NewEmp As New EmployeeItem
            NewEmp.Name = dr("EmployeeName")
            NewEmp.EmployeeID = dr("EmployeeID")
            ReturnList.Add(NewEmp)
        Next
        Return ReturnList
    End Function

    Public Overrides Function GetLubeStickerSelection(Vehicle As VehicleItem) As LubeStickerItem
        Dim ReturnItem As LubeStickerItem = Nothing
        If Vehicle IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(Vehicle.VehicleID) Then
                ' Picks the selection with the latest DatePerformed for the vehicle. A blank
                ' VehicleID or no rows returns Nothing.
                Dim SQL As String = " SELECT TOP 1 * FROM BOT_LSP_Selection WHERE VehicleID = '{0}' ORDER BY DatePerformed DESC "
                SQL = String.Format(SQL, Replace(Vehicle.VehicleID, "'", "''"))
                Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
                If Results.Rows.Count = 1 Then
                    ReturnItem = New LubeStickerItem
                    ReturnItem.Interval.AddDays = Results.Rows(0)("AddDays")
                    ReturnItem.Interval.AddOdometer = Results.Rows(0)("AddOdom")
                    ' AddDays and AddOdom are read directly, but OilViscosity and OilType go
                    ' through CheckDbNull, with String.Empty and "Custom Interval" given as the
                    ' fallbacks.
                    ReturnItem.Viscosity = CheckDbNull(Results.Rows(0)("OilViscosity"), String.Empty)
                    ReturnItem.Interval.Description = CheckDbNull(Results.Rows(0)("OilType"), "Custom Interval")
                End If
            End If
        End If
        Return ReturnItem
    End Function

    ''' <summary>
    ''' A new list is built on each call, so callers can change it freely. GetCustomerPhones depends
    ''' on these exact strings matching its column aliases.
    ''' </summary>
    Public Overrides Function GetPhoneDescriptions() As List(Of String)
        Dim ReturnList As New List(Of String)
        Dim PhoneList() As String = {"Home", "Work", "Other"}
        For Each item In PhoneList
            ReturnList.Add(item)
        Next
        Return ReturnList
    End Function

    Public Overrides Function GetRecommendations(Vehicle As VehicleItem) As List(Of RecommendationItem)
        Return New List(Of RecommendationItem)
    End Function

End Class
