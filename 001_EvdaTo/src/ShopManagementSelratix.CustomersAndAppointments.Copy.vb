' Reads shop data from the database (advanced schedules, appointments, canned jobs, categories,
' black-out dates, customers and their phones) by building SQL text, running it through
' _DatabaseConnection and copying each returned row onto item objects. Both appointment queries
' return the same column aliases so they can share ParseAppointmentsDataTable, and both canned-job
' queries share ParseCannedJobsDataTable in the same way. Lookups by phone or by vehicle first
' find a customer UniqueId and then call GetCustomer, so GetCustomer is the one place where a
' customer's detail fields are filled. The appointment, appointment-count, black-out and
' work-order canned-job queries filter on the value of GetLocationID, which String.Format or
' interpolation puts into the text.
Partial Public Class ShopManagementSelratix
    Inherits ShopManagement

    ''' <summary>
    ''' The inner join returns only packages that have an advanced-schedule row. The left join on
    ''' the package type keeps packages that have no type; their CategoryID and Category come back
    ''' null and are passed through Utilities.CheckDbNull with an empty-string fallback.
    ''' </summary>
    Public Overrides Function GetAdvancedSchedules() As List(Of AdvancedScheduleItem)
        Dim AdvancedSchedules As New List(Of AdvancedScheduleItem)
        Dim SQL As String = String.Empty
        SQL &= " SELECT        BOT_LSP_AdvSched.AdvSchedId, QwPackage.PackageId AS CannedJobID, ISNULL(QwPackage.Title, '') AS Name, ISNULL(QwPackage.Description, '') AS Description, "
        SQL &= "                          QwPackageType.QwPackageTypeId AS CategoryID, QwPackageType.TypeName AS Category, BOT_LSP_AdvSched.AutoAddRec, BOT_LSP_AdvSched.AutoAddAppt, "
        SQL &= "                          BOT_LSP_AdvSched.OdoInterval, BOT_LSP_AdvSched.DaysInterval, BOT_LSP_AdvSched.RecText, BOT_LSP_AdvSched.ApptLaborHrs, "
        SQL &= "                          BOT_LSP_AdvSched.DeleteOldRec"
        SQL &= " FROM            QwPackage INNER JOIN"
        SQL &= "                          BOT_LSP_AdvSched ON QwPackage.PackageId = BOT_LSP_AdvSched.CannedJobId LEFT OUTER JOIN"
        SQL &= "                          QwPackageType ON QwPackage.PackageTypeId = QwPackageType.QwPackageTypeId"
        SQL &= " ORDER BY QwPackage.Title, Description"

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each dr As DataRow In dt.Rows
            Dim CJ As New AdvancedScheduleItem
            ' DataRow lookup by name falls back to a case-insensitive match, so "AdvSchedID" finds
            ' the AdvSchedId column selected above.
            CJ.AdvancedScheduleID = dr("AdvSchedID")
            CJ.AutoAddRecommendation = dr("AutoAddRec")
            CJ.AutoAddAppointment = dr("AutoAddAppt")
            CJ.LaborHours = dr("ApptLaborHrs")
            CJ.Recommendation = dr("RecText")
            CJ.OdometerInterval = dr("OdoInterval")
            CJ.DaysInterval = dr("DaysInterval")
            CJ.CannedJob.CannedJobID = dr("CannedJobID")
            CJ.CannedJob.Name = dr("Name")
            CJ.CannedJob.Description = dr("Description")
            CJ.CannedJob.CategoryID = Utilities.CheckDbNull(dr("CategoryID"), String.Empty)
            CJ.CannedJob.Category = Utilities.CheckDbNull(dr("Category"), String.Empty)
            ' The display name joins Name and Description with " - ". For example, "Oil Change"
            ' and "Synthetic" give "Oil Change - Synthetic", and an empty description gives "Oil
            ' Change - ".
            CJ.CannedJob.DisplayName = CJ.CannedJob.Name & " - " & CJ.CannedJob.Description
            AdvancedSchedules.Add(CJ)
        Next

        Return AdvancedSchedules
    End Function

    ''' <summary>
    ''' Delegates with a start of 1 January 1970, so it returns every matching appointment for the
    ''' customer from that day on.
    ''' </summary>
    Public Overrides Function GetAppointments(Customer As CustomerItem) As List(Of AppointmentItem)
        Return GetAppointments(Customer, New Date(1970, 1, 1))
    End Function

    ''' <summary>
    ''' Returns this location's appointments in order state 7 for one customer, with dates on or
    ''' after StartDate. The rows are turned into items by ParseAppointmentsDataTable.
    ''' </summary>
    Public Overrides Function GetAppointments(Customer As CustomerItem, StartDate As Date) As List(Of AppointmentItem)
        Dim SQL As String = String.Empty
        SQL &= "    SELECT        CAST(SrHeader.srOrderID AS nvarchar(50)) AS AppointmentID, "
        SQL &= " 						 ISNULL(CAST(CustomerMember.UniqueId AS nvarchar(50)), '') AS CustomerID, "
        SQL &= "                          ISNULL(CAST(CustomerVehicle.UniqueId AS nvarchar(50)), '') AS VehicleID, "
        SQL &= " 						 ISNULL(Customer.CompanyName, '') AS Company, ISNULL(CustomerMember.NameFirst, '') AS FirstName, "
        SQL &= "                          ISNULL(CustomerMember.NameLast, '') AS LastName, ISNULL(CAST(CustomerVehicle.WcYear AS NVARCHAR(10)), '') AS VehicleYear, ISNULL(CustomerVehicle.WcMakeText, '') AS VehicleMake, "
        SQL &= "                          ISNULL(CustomerVehicle.WcModelText, '') AS VehicleModel, "
        ' ServiceDuration is in minutes and is cast to decimal before dividing, so 90 gives 1.5
        ' hours rather than the integer 1. A null duration counts as 30 minutes, which gives 0.5.
        SQL &= " 						 SrHeader.AppointmentDate, CAST(ISNULL(SrHeader.ServiceDuration, 30) AS decimal(9,2)) / 60 AS ScheduledHours,"
        SQL &= " 						 ISNULL(SrHeader.PublicComment, '') AS Note, '' AS Category"
        SQL &= " FROM            SrHeader INNER JOIN"
        ' Because Customer, SrOrderState, CustomerMember and AppointmentCalendarXRef are inner
        ' joins, a header that is missing any of those rows is dropped. The vehicle is a left
        ' join, so appointments without a vehicle stay and get empty vehicle columns.
        SQL &= "                          Customer ON Customer.CompanyId = SrHeader.CompanyId AND Customer.CustomerId = SrHeader.CustomerId INNER JOIN"
        SQL &= "                          SrOrderState ON SrHeader.SrOrderStateId = SrOrderState.SrOrderStateId INNER JOIN"
        SQL &= "                          CustomerMember ON SrHeader.CompanyId = CustomerMember.CompanyId AND SrHeader.CustomerId = CustomerMember.CustomerId AND "
        SQL &= "                          SrHeader.CustomerMemberId = CustomerMember.CustomerMemberId INNER JOIN"
        SQL &= "                          AppointmentCalendarXRef ON SrHeader.CompanyId = AppointmentCalendarXRef.CompanyId AND SrHeader.LocationId = AppointmentCalendarXRef.LocationId AND "
        SQL &= "                          SrHeader.SrOrderId = AppointmentCalendarXRef.SrOrderId LEFT OUTER JOIN"
        SQL &= "                          CustomerVehicle ON CustomerVehicle.CompanyId = SrHeader.CompanyId AND CustomerVehicle.CustomerId = SrHeader.CustomerId AND "
        SQL &= "                          CustomerVehicle.CustomerVehicleId = SrHeader.CustomerVehicleId"
        SQL &= " WHERE        (SrHeader.CompanyId = 1) AND (SrHeader.LocationId = {2}) AND (SrHeader.SrOrderStateId = 7) "
        ' The range runs from midnight at the start of StartDate, since only the date
        ' part is passed.
        SQL &= " 					AND CustomerMember.UniqueId = '{0}' AND SrHeader.AppointmentDate >= '{1}'"
        ' Placeholder {0} takes the customer UniqueId with single quotes doubled, {1} the date and
        ' {2} the location. A Nothing CustomerID becomes an empty string first, so Replace is
        ' never called on Nothing.
        SQL = String.Format(SQL, If(Customer.CustomerID, String.Empty).Replace("'", "''"), StartDate.ToString("yyyy-MM-dd"), GetLocationID)

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        Return ParseAppointmentsDataTable(Results)
    End Function

    ''' <summary>
    ''' Uses the same select and joins as the per-customer overload, but filters on a day range
    ''' instead of a customer. Both ends are whole days, so passing the same date for StartDate and
    ''' EndDate returns that single day from 0:0:0 to 23:59:59.
    ''' </summary>
    Public Overrides Function GetAppointments(StartDate As Date, EndDate As Date) As List(Of AppointmentItem)
        Dim SQL As String = String.Empty
        SQL &= "    SELECT        CAST(SrHeader.srOrderID AS nvarchar(50)) AS AppointmentID, "
        SQL &= " 						 ISNULL(CAST(CustomerMember.UniqueId AS nvarchar(50)), '') AS CustomerID, "
        SQL &= "                          ISNULL(CAST(CustomerVehicle.UniqueId AS nvarchar(50)), '') AS VehicleID, "
        SQL &= " 						 ISNULL(Customer.CompanyName, '') AS Company, ISNULL(CustomerMember.NameFirst, '') AS FirstName, "
        SQL &= "                          ISNULL(CustomerMember.NameLast, '') AS LastName, ISNULL(CAST(CustomerVehicle.WcYear AS NVARCHAR(10)), '') AS VehicleYear, ISNULL(CustomerVehicle.WcMakeText, '') AS VehicleMake, "
        SQL &= "                          ISNULL(CustomerVehicle.WcModelText, '') AS VehicleModel, "
        SQL &= " 						 SrHeader.AppointmentDate, CAST(ISNULL(SrHeader.ServiceDuration, 30) AS decimal(9,2)) / 60 AS ScheduledHours,"
        SQL &= " 						 ISNULL(SrHeader.PublicComment, '') AS Note, '' AS Category"
        SQL &= " FROM            SrHeader INNER JOIN"
        SQL &= "                          Customer ON Customer.CompanyId = SrHeader.CompanyId AND Customer.CustomerId = SrHeader.CustomerId INNER JOIN"
        SQL &= "                          SrOrderState ON SrHeader.SrOrderStateId = SrOrderState.SrOrderStateId INNER JOIN"
        SQL &= "                          CustomerMember ON SrHeader.CompanyId = CustomerMember.CompanyId AND SrHeader.CustomerId = CustomerMember.CustomerId AND "
        SQL &= "                          SrHeader.CustomerMemberId = CustomerMember.CustomerMemberId INNER JOIN"
        SQL &= "                          AppointmentCalendarXRef ON SrHeader.CompanyId = AppointmentCalendarXRef.CompanyId AND SrHeader.LocationId = AppointmentCalendarXRef.LocationId AND "
        SQL &= "                          SrHeader.SrOrderId = AppointmentCalendarXRef.SrOrderId LEFT OUTER JOIN"
        SQL &= "                          CustomerVehicle ON CustomerVehicle.CompanyId = SrHeader.CompanyId AND CustomerVehicle.CustomerId = SrHeader.CustomerId AND "
        SQL &= "                          CustomerVehicle.CustomerVehicleId = SrHeader.CustomerVehicleId"
        SQL &= " WHERE        (SrHeader.CompanyId = 1) AND (SrHeader.LocationId = {2}) AND (SrHeader.SrOrderStateId = 7) "
        SQL &= "     AND SrHeader.AppointmentDate BETWEEN '{0} 0:0:0' AND '{1} 23:59:59'"
        ' Here {0} and {1} are the start and end dates and {2} is the location. The time parts are
        ' written into the SQL text, so only the date part of each argument matters.
        SQL = String.Format(SQL, StartDate.ToString("yyyy-MM-dd"), EndDate.ToString("yyyy-MM-dd"), GetLocationID)

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        Return ParseAppointmentsDataTable(Results)
    End Function

    ''' <summary>
    ''' Relies on the column aliases that both GetAppointments queries produce. Because those
    ''' queries wrap the ID columns in ISNULL(..., ''), the empty-string checks below never see
    ''' DBNull. When an ID is empty, no customer or vehicle object is attached and those properties
    ''' keep the item's defaults.
    ''' </summary>
    Private Function ParseAppointmentsDataTable(Results As DataTable) As List(Of AppointmentItem)
        Dim Appointments As New List(Of AppointmentItem)
        For Each dr As DataRow In Results.Rows
            Dim Appointment As New AppointmentItem
            Appointment.AppointmentID = dr("AppointmentID")
            Appointment.AppointmentDate = dr("AppointmentDate")
            ' ScheduledHours arrives as a decimal from the SQL division, for example 0.5 for a
            ' 30-minute slot.
            Appointment.Hours = dr("ScheduledHours")
            Appointment.Note = dr("Note")
            Appointment.Category = dr("Category")
            ' A customer is attached only when the member UniqueId is non-empty. Company, first
            ' and last name are taken from the same row.
            If dr("CustomerID") <> String.Empty Then
                Dim CustomerItem As New CustomerItem
                CustomerItem.CustomerID = dr("CustomerID")
                CustomerItem.Company = dr("Company")
                CustomerItem.FirstName = dr("FirstName")
                CustomerItem.LastName = dr("LastName")
                Appointment.Customer = CustomerItem
            End If
            ' A vehicle is attached only when a vehicle was joined. When it is present, the year
            ' comes back as text, since the query casts WcYear to NVARCHAR.
            If dr("VehicleID") <> String.Empty Then
                Dim VehicleItem As New VehicleItem
                VehicleItem.VehicleID = dr("VehicleID")
                VehicleItem.Year = dr("VehicleYear")
                VehicleItem.Make = dr("VehicleMake")
                VehicleItem.Model = dr("VehicleModel")
                Appointment.Vehicle = VehicleItem
            End If
            Appointments.Add(Appointment)
        Next
        Return Appointments
    End Function

    ''' <summary>
    ''' Counts state-7 headers for this location per calendar day, from StartDate onward, in
    ''' ascending date order. Casting to DATE drops the time, so three appointments at different
    ''' hours on one day give a single pair with count 3. This query has no joins or CompanyId
    ''' filter, so its counts are not limited to the rows GetAppointments returns.
    ''' </summary>
    Public Overrides Function GetAppointmentsCountByDate(StartDate As Date) As List(Of KeyValuePair(Of Date, Integer))
        Dim AppointmentsByDate As New List(Of KeyValuePair(Of Date, Integer))
        Dim SQL As String = String.Empty
        SQL &= " SELECT        CAST(SrHeader.AppointmentDate AS DATE) AS AppointmentDate, COUNT(SrHeader.AppointmentDate) AS AppointmentCount "
        SQL &= " FROM            SrHeader"
        SQL &= " WHERE        (SrHeader.SrOrderStateId = 7) AND (SrHeader.LocationId = {1}) AND (CAST(SrHeader.AppointmentDate AS DATE) >= '{0}')"
        SQL &= " GROUP BY CAST(SrHeader.AppointmentDate AS DATE) "
        SQL &= " ORDER BY AppointmentDate ASC"

        SQL = String.Format(SQL, StartDate.ToString("yyyy-MM-dd"), GetLocationID)

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each dr As DataRow In dt.Rows
            ' Each key is the day at midnight, because the cast to DATE removed the time part.
            AppointmentsByDate.Add(New KeyValuePair(Of Date, Integer)(dr("AppointmentDate"), dr("AppointmentCount")))
        Next
        Return AppointmentsByDate
    End Function

    Public Overrides Function GetBlackOutDates() As List(Of Date)
        Dim BlackOutDates As New List(Of Date)
        ' Returns the black-out dates stored for the current location, sorted from earliest to
        ' latest. An empty table gives an empty list.
        Dim dt As DataTable = _DatabaseConnection.FillDataTable($"SELECT BlackOutDate FROM [BOT_LSP_BlackOut] WHERE LocationID = {GetLocationID()} ORDER BY BlackOutDate")
        For Each dr As DataRow In dt.Rows
            BlackOutDates.Add(dr("BlackOutDate"))
        Next

        Return BlackOutDates
    End Function

    Public Overrides Function GetBotDbVersion() As Integer
        ' Returns the VersionNumber of whichever single row TOP 1 yields from BOT_DbVersion.
        Return _DatabaseConnection.Scalar($"SELECT TOP 1 VersionNumber FROM BOT_DbVersion")
    End Function

    ''' <summary>
    ''' Lists only active packages. The inner join to QwPackageType leaves out packages without a
    ''' type, unlike the left join in GetAdvancedSchedules.
    ''' </summary>
    Public Overrides Function GetCannedJobs() As List(Of CannedJobItem)
        Dim SQL As String = String.Empty
        SQL &= "  SELECT PackageID AS CannedJobID, ISNULL(Title, '') AS Name, ISNULL(Description, '') AS Description,	"
        SQL &= " 				QwPackageType.QwPackageTypeId AS CategoryID, QwPackageType.TypeName AS Category"
        SQL &= "  FROM   QwPackage INNER JOIN"
        SQL &= " 		QwPackageType ON QwPackage.PackageTypeId = QwPackageType.QwPackageTypeId"
        SQL &= " WHERE QwPackage.IsActive = 1"
        SQL &= " ORDER BY Title, Description"
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        Return ParseCannedJobsDataTable(Results)
    End Function

    ''' <summary>
    ''' Lists the packages attached to one work order at the current location. Package rows with
    ''' IsPackageDeleted set, or with SrPackageStateID 95 or 98, are left out.
    ''' </summary>
    Public Overrides Function GetCannedJobs(WorkOrder As WorkOrderItem) As List(Of CannedJobItem)
        Dim SQL As String = String.Empty
        SQL &= " SELECT        QwPackage.PackageId AS CannedJobID, ISNULL(QwPackage.Title, '') AS Name, ISNULL(QwPackage.Description, '') AS Description, QwPackageType.QwPackageTypeId AS CategoryID, "
        SQL &= "                          QwPackageType.TypeName AS Category"
        SQL &= " FROM            QwPackage INNER JOIN"
        SQL &= "                          QwPackageType ON QwPackage.PackageTypeId = QwPackageType.QwPackageTypeId INNER JOIN"
        SQL &= "                          SrPackage ON QwPackage.CompanyId = SrPackage.CompanyId AND QwPackage.PackageId = SrPackage.PackageId INNER JOIN"
        SQL &= "                          SrHeader ON SrPackage.CompanyId = SrHeader.CompanyId AND SrPackage.LocationId = SrHeader.LocationId AND SrPackage.SrOrderId = SrHeader.SrOrderId"
        SQL &= " WHERE SrPackage.IsPackageDeleted IS NULL AND SrPackage.SrPackageStateID NOT IN (95,98) AND  SrHeader.srOrderID = {0} AND srHeader.LocationID = {1}"
        SQL &= " ORDER BY QwPackage.Title, Description"
        ' WorkOrderID and the location go into the SQL unquoted, so they must format as numbers
        ' for the query to parse.
        SQL = String.Format(SQL, WorkOrder.WorkOrderID, GetLocationID)
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        Return ParseCannedJobsDataTable(Results)
    End Function

    ''' <summary>
    ''' Shared by both GetCannedJobs overloads and follows the same field rules as the canned job
    ''' inside GetAdvancedSchedules. Category fields pass through CheckDbNull with an empty-string
    ''' fallback, and DisplayName is "Name - Description".
    ''' </summary>
    Private Function ParseCannedJobsDataTable(Results As DataTable) As List(Of CannedJobItem)
        Dim CannedJobs As New List(Of CannedJobItem)
        For Each dr As DataRow In Results.Rows
            Dim CJ As New CannedJobItem
            CJ.CannedJobID = dr("CannedJobID")
            CJ.Name = dr("Name")
            CJ.Description = dr("Description")
            CJ.CategoryID = Utilities.CheckDbNull(dr("CategoryID"), String.Empty)
            CJ.Category = Utilities.CheckDbNull(dr("Category"), String.Empty)
            CJ.DisplayName = CJ.Name & " - " & CJ.Description
            CannedJobs.Add(CJ)
        Next

        Return CannedJobs
    End Function

    Public Overrides Function GetCategories() As List(Of KeyValuePair(Of String, String))
        ' Builds key/value pairs of package-type id and type name, ordered by name, using
        ' _DatabaseConnection.FillKeyValuePairList.
        Return _DatabaseConnection.FillKeyValuePairList("SELECT QwPackageTypeId, TypeName FROM QwPackageType ORDER BY TypeName")
    End Function

    ''' <summary>
    ''' Returns Nothing unless the query yields exactly one row, so both zero matches and several
    ''' matches give Nothing. In VB, a Nothing CustomerID compares equal to String.Empty, so it also
    ''' skips the query and never reaches Replace.
    ''' </summary>
    Public Overrides Function GetCustomer(Customer As CustomerItem) As CustomerItem
        Dim MyCustomer As CustomerItem = Nothing

        If Customer.CustomerID <> String.Empty Then
            ' Email is the first 'Email' contact linked to this member, or '' if there is none.
            ' The address comes from the customer's 'PRIMARY' address row, and its columns fall
            ' back to '' when that row is absent.
            Dim SQL As String = "SELECT        cm.UniqueId AS CustomerID, ISNULL(Customer.CompanyName, '') AS Company, ISNULL(cm.NameLast, '') AS LastName, ISNULL(cm.NameFirst, '') AS FirstName,                          
		                               ISNULL(CustomerAddress.Address1, '') AS Address, ISNULL(CustomerAddress.Address2, '')                          
		                                AS Address2, ISNULL(CustomerAddress.City, '') AS City, ISNULL(CustomerAddress.State, '') AS State, ISNULL(CustomerAddress.Zipcode, '') AS Zip,
			                            COALESCE((SELECT     TOP 1    Contact.ContactData
             	                            FROM            Contact INNER JOIN
             								                            ContactCustomerMemberXref ON Contact.ContactId = ContactCustomerMemberXref.ContactId
             	                            WHERE ContactTypeID = 'Email' AND ContactCustomerMemberXref.CustomerMemberID = cm.CustomerMemberID AND ContactCustomerMemberXref.CustomerID = cm.CustomerID), '') AS Email
		                            FROM CustomerMember cm INNER JOIN
				                            Customer ON cm.CustomerId = Customer.CustomerId LEFT OUTER JOIN
				                            CustomerAddress ON Customer.CustomerId = CustomerAddress.CustomerId AND CustomerAddress.CustomerAddressId = 'PRIMARY'				
		                            WHERE cm.UniqueId = '{0}'"
            SQL = String.Format(SQL, Customer.CustomerID.Replace("'", "''"))
            Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
            If dt.Rows.Count = 1 Then
                Dim dr As DataRow = dt.Rows(0)
                MyCustomer = New CustomerItem
                ' The ID is copied from the argument rather than read from the row; the WHERE
                ' clause makes the two equal.
                MyCustomer.CustomerID = Customer.CustomerID
                MyCustomer.Company = dr("Company")
                MyCustomer.FirstName = dr("FirstName")
                MyCustomer.LastName = dr("LastName")
                MyCustomer.Address = dr("Address")
                MyCustomer.City = dr("City")
                MyCustomer.State = dr("State")
                MyCustomer.Zip = dr("Zip")
                MyCustomer.Email = dr("Email")
            End If
        End If
        Return MyCustomer
    End Function

    ''' <summary>
    ''' Overwrites the caller's PhoneNumber.PhoneNumber with its digits only. For example, "(123)
    ''' 456-7890" becomes "1234567890". Only a result of exactly ten digits is searched; any other
    ''' length returns an empty list.
    ''' </summary>
    Public Overrides Function GetCustomersFromPhone(PhoneNumber As PhoneNumberItem, LimitToFirstFound As Boolean) As List(Of CustomerItem)
        Dim Customers As New List(Of CustomerItem)
        PhoneNumber.PhoneNumber = Utilities.RemoveNonNumeric(PhoneNumber.PhoneNumber)

        If PhoneNumber.PhoneNumber.Length = 10 Then
            Dim SQL As String

            SQL = String.Empty
            ' LimitToFirstFound decides whether one or all matching customers are returned.
            ' ContactData must be stored as the same bare digits to match.
            SQL &= " SELECT        CAST(CustomerMember.UniqueId AS nvarchar(50)) AS CustID"
            SQL &= " FROM            Contact INNER JOIN"
            SQL &= "                          ContactCustomerMemberXref ON Contact.ContactId = ContactCustomerMemberXref.ContactId INNER JOIN"
            SQL &= "                          CustomerMember ON ContactCustomerMemberXref.CompanyId = CustomerMember.CompanyId AND ContactCustomerMemberXref.CustomerId = CustomerMember.CustomerId AND "
            SQL &= "                          ContactCustomerMemberXref.CustomerMemberId = CustomerMember.CustomerMemberId"
            SQL &= " WHERE ContactData = '{0}'"
            SQL = String.Format(SQL, PhoneNumber.PhoneNumber.toParam)
            Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
            For Each dr As DataRow In dt.Rows
                ' Each match is expanded by a separate GetCustomer query. If GetCustomer finds no
                ' single row, it returns Nothing, and that Nothing is added to the list as it is.
                Customers.Add(GetCustomer(New CustomerItem(dr("CustID"))))
                If LimitToFirstFound Then Exit For
            Next
        End If

        Return Customers
    End Function

    ''' <summary>
    ''' Finds the customer that owns the vehicle's UniqueId, using only the member flagged IsPrimary
    ''' = 1, and then loads the full record through GetCustomer. A Nothing vehicle, or a blank or
    ''' whitespace ID from Scalar, leaves the result as Nothing.
    ''' </summary>
    Public Overrides Function GetCustomerFromVehicle(Vehicle As VehicleItem) As CustomerItem
        Dim Customer As CustomerItem = Nothing

        If Vehicle IsNot Nothing Then
            Dim SQL As String = String.Empty
            SQL &= " SELECT        ISNULL(CAST(CustomerMember.UniqueId AS nvarchar(50)), '') AS CustomerID"
            SQL &= " FROM            Customer INNER JOIN"
            SQL &= "                          CustomerMember ON Customer.CompanyId = CustomerMember.CompanyId AND Customer.CustomerId = CustomerMember.CustomerId INNER JOIN"
            SQL &= "                          CustomerVehicle ON Customer.CompanyId = CustomerVehicle.CompanyId AND Customer.CustomerId = CustomerVehicle.CustomerId"
            SQL &= " WHERE        (CustomerMember.IsPrimary = 1) AND CustomerVehicle.UniqueID = '{0}'"
            ' A Nothing VehicleID is replaced with an empty string before single quotes are
            ' doubled for the SQL literal.
            SQL = String.Format(SQL, If(Vehicle.VehicleID, String.Empty).Replace("'", "''"))
            Dim CustomerID As String = _DatabaseConnection.Scalar(SQL)
            If Not String.IsNullOrWhiteSpace(CustomerID) Then
                Customer = GetCustomer(New CustomerItem(CustomerID))
            End If
        End If
        Return Customer
    End Function

    ''' <summary>
    ''' Returns every 'Phone' contact linked to the member whose UniqueId matches the customer. Each
    ''' number is reduced to digits so it is in the same form GetCustomersFromPhone searches for.
    ''' </summary>
    Public Overrides Function GetCustomerPhones(Customer As CustomerItem) As List(Of PhoneNumberItem)
        Dim PhoneNumbers As New List(Of PhoneNumberItem)
        Dim SQL As String = String.Empty
        SQL &= " SELECT  Contact.ContactId AS PhoneID, PhoneType AS PhoneType,  ISNULL(ContactData, '') AS PhoneNumber, ISNULL(PhoneExtension, '') AS Extension"
        ' The cross-reference is joined on CustomerId and CustomerMemberId, so only this member's
        ' phones are returned.
        SQL &= " 		FROM CustomerMember INNER JOIN ContactCustomerMemberXref ON CustomerMember.CustomerId = ContactCustomerMemberXref.CustomerId AND CustomerMember.CustomerMemberId = ContactCustomerMemberXref.CustomerMemberId INNER JOIN Contact ON ContactCustomerMemberXref.ContactId = Contact.ContactId"
        SQL &= " 		WHERE CustomerMember.UniqueId = '{0}' AND Contact.ContactTypeId = 'Phone'"
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, If(Customer.CustomerID, String.Empty).Replace("'", "''")))
        For Each dr As DataRow In dt.Rows
            Dim PhoneNumber As New PhoneNumberItem
            ' ContactId is stored as text through ToString, whatever its database type.
            PhoneNumber.PhoneID = dr("PhoneID").ToString
            PhoneNumber.PhoneType = dr("PhoneType")
            PhoneNumber.Extension = dr("Extension")
            PhoneNumber.PhoneNumber = Utilities.RemoveNonNumeric(dr("PhoneNumber"))
            ' The SMS flags come from comparing PhoneType with two settings. Because of the
            ' ElseIf, a type that matches both settings is marked only as primary SMS, and a type
            ' that matches neither leaves both flags at their defaults.
            If PhoneNumber.PhoneType = Settings("BOT.MessageManager.sMobileTitle1") Then
                PhoneNumber.IsPrimarySMS = True
            ElseIf PhoneNumber.PhoneType = Settings("BOT.MessageManager.sMobileTitle2") Then
                PhoneNumber.IsSecondarySMS = True
            End If
            PhoneNumbers.Add(PhoneNumber)
        Next

        Return PhoneNumbers
    End Function

End Class
