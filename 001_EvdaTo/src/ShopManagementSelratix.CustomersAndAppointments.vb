Partial Public Class ShopManagementSelratix
    Inherits ShopManagement

#Region "Get Methods"

#Region "Classes"
    Public Overrides Function GetAdvancedSchedules() As List(Of AdvancedScheduleItem)
        Dim Schedules As New List(Of AdvancedScheduleItem)

        Dim SQL As String = String.Empty
        SQL &= " SELECT        BOT_LSP_AdvSched.AdvSchedId, QwPackage.PackageId AS CannedJobID, ISNULL(QwPackage.Title, '') AS Name, ISNULL(QwPackage.Description, '') AS Description, "
        SQL &= "                          QwPackageType.QwPackageTypeId AS CategoryID, QwPackageType.TypeName AS Category, BOT_LSP_AdvSched.AutoAddRec, BOT_LSP_AdvSched.AutoAddAppt, "
        SQL &= "                          BOT_LSP_AdvSched.OdoInterval, BOT_LSP_AdvSched.DaysInterval, BOT_LSP_AdvSched.RecText, BOT_LSP_AdvSched.ApptLaborHrs, "
        SQL &= "                          BOT_LSP_AdvSched.DeleteOldRec"
        SQL &= " FROM            QwPackage INNER JOIN"
        SQL &= "                          BOT_LSP_AdvSched ON QwPackage.PackageId = BOT_LSP_AdvSched.CannedJobId LEFT OUTER JOIN"
        SQL &= "                          QwPackageType ON QwPackage.PackageTypeId = QwPackageType.QwPackageTypeId"
        SQL &= " ORDER BY QwPackage.Title, Description"

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each RowItem As DataRow In Results.Rows
            Dim Schedule As New AdvancedScheduleItem
            Schedule.AdvancedScheduleID = RowItem("AdvSchedID")
            Schedule.AutoAddRecommendation = RowItem("AutoAddRec")
            Schedule.AutoAddAppointment = RowItem("AutoAddAppt")
            Schedule.LaborHours = RowItem("ApptLaborHrs")
            Schedule.Recommendation = RowItem("RecText")
            Schedule.OdometerInterval = RowItem("OdoInterval")
            Schedule.DaysInterval = RowItem("DaysInterval")
            Schedule.CannedJob.CannedJobID = RowItem("CannedJobID")
            Schedule.CannedJob.Name = RowItem("Name")
            Schedule.CannedJob.Description = RowItem("Description")
            Schedule.CannedJob.CategoryID = CheckDbNull(RowItem("CategoryID"), String.Empty)
            Schedule.CannedJob.Category = CheckDbNull(RowItem("Category"), String.Empty)
            Schedule.CannedJob.DisplayName = Schedule.CannedJob.Name & " - " & Schedule.CannedJob.Description
            Schedules.Add(Schedule)
        Next

        Return Schedules
    End Function

    Public Overloads Overrides Function GetAppointments(Customer As CustomerItem) As List(Of AppointmentItem)
        Return GetAppointments(Customer, New DateTime(1970, 1, 1))
    End Function

    Public Overloads Overrides Function GetAppointments(Customer As CustomerItem, StartDate As DateTime) As List(Of AppointmentItem)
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
        SQL &= " 					AND CustomerMember.UniqueId = '{0}' AND SrHeader.AppointmentDate >= '{1}'"
        SQL = String.Format(SQL, Customer.CustomerID.toParam(), StartDate.ToString("yyyy-MM-dd"), GetLocationID())

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        Return ParseAppointmentsDataTable(Results)
    End Function
    Public Overloads Overrides Function GetAppointments(StartDate As Date, EndDate As Date) As System.Collections.Generic.List(Of AppointmentItem)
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
        SQL = String.Format(SQL, StartDate.ToString("yyyy-MM-dd"), EndDate.ToString("yyyy-MM-dd"), GetLocationID())

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        Return ParseAppointmentsDataTable(Results)
    End Function

    Private Function ParseAppointmentsDataTable(Results As DataTable) As List(Of AppointmentItem)
        Dim Appointments As New List(Of AppointmentItem)

        For Each RowItem As DataRow In Results.Rows
            Dim Appointment As New AppointmentItem
            Appointment.AppointmentID = RowItem("AppointmentID")
            Appointment.AppointmentDate = RowItem("AppointmentDate")
            Appointment.Hours = RowItem("ScheduledHours")
            Appointment.Note = RowItem("Note")
            Appointment.Category = RowItem("Category")
            'Add Customer
            If RowItem("CustomerID") <> String.Empty Then
                Dim Customer As New CustomerItem
                Customer.CustomerID = RowItem("CustomerID")
                Customer.Company = RowItem("Company")
                Customer.FirstName = RowItem("FirstName")
                Customer.LastName = RowItem("LastName")
                Appointment.Customer = Customer
            End If
            'Add Vehicle
            If RowItem("VehicleID") <> String.Empty Then
                Dim Vehicle As New VehicleItem
                Vehicle.VehicleID = RowItem("VehicleID")
                Vehicle.Year = RowItem("VehicleYear")
                Vehicle.Make = RowItem("VehicleMake")
                Vehicle.Model = RowItem("VehicleModel")
                Appointment.Vehicle = Vehicle
            End If
            Appointments.Add(Appointment)
        Next
        Return Appointments
    End Function

    Public Overrides Function GetAppointmentsCountByDate(StartDate As Date) As System.Collections.Generic.List(Of KeyValuePair(Of System.DateTime, Integer))
        Dim Results As New List(Of KeyValuePair(Of Date, Integer))

        Dim SQL As String = String.Empty
        SQL &= " SELECT        CAST(SrHeader.AppointmentDate AS DATE) AS AppointmentDate, COUNT(SrHeader.AppointmentDate) AS AppointmentCount "
        SQL &= " FROM            SrHeader"
        SQL &= " WHERE        (SrHeader.SrOrderStateId = 7) AND (SrHeader.LocationId = {1}) AND (CAST(SrHeader.AppointmentDate AS DATE) >= '{0}')"
        SQL &= " GROUP BY CAST(SrHeader.AppointmentDate AS DATE) "
        SQL &= " ORDER BY AppointmentDate ASC"
        SQL = String.Format(SQL, StartDate.ToString("yyyy-MM-dd"), GetLocationID())
        Dim Appointments As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each RowItem As DataRow In Appointments.Rows
            Results.Add(New KeyValuePair(Of Date, Integer)(RowItem("AppointmentDate"), RowItem("AppointmentCount")))
        Next

        Return Results
    End Function

    Public Overrides Function GetBlackOutDates() As List(Of Date)
        Dim BlackOuts As New List(Of Date)

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT BlackOutDate FROM [BOT_LSP_BlackOut] WHERE LocationID = {0} ORDER BY BlackOutDate", GetLocationID()))
        For Each RowItem As DataRow In Results.Rows
            BlackOuts.Add(RowItem("BlackOutDate"))
        Next

        Return BlackOuts
    End Function

    Public Overrides Function GetBotDbVersion() As Integer
        Return _DatabaseConnection.Scalar("SELECT TOP 1 VersionNumber FROM BOT_DbVersion")
    End Function

    Public Overrides Function GetCannedJobs() As System.Collections.Generic.List(Of CannedJobItem)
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

    Public Overrides Function GetCannedJobs(WorkOrder As WorkOrderItem) As System.Collections.Generic.List(Of CannedJobItem)
        Dim SQL As String = String.Empty
        SQL &= " SELECT        QwPackage.PackageId AS CannedJobID, ISNULL(QwPackage.Title, '') AS Name, ISNULL(QwPackage.Description, '') AS Description, QwPackageType.QwPackageTypeId AS CategoryID, "
        SQL &= "                          QwPackageType.TypeName AS Category"
        SQL &= " FROM            QwPackage INNER JOIN"
        SQL &= "                          QwPackageType ON QwPackage.PackageTypeId = QwPackageType.QwPackageTypeId INNER JOIN"
        SQL &= "                          SrPackage ON QwPackage.CompanyId = SrPackage.CompanyId AND QwPackage.PackageId = SrPackage.PackageId INNER JOIN"
        SQL &= "                          SrHeader ON SrPackage.CompanyId = SrHeader.CompanyId AND SrPackage.LocationId = SrHeader.LocationId AND SrPackage.SrOrderId = SrHeader.SrOrderId"
        SQL &= " WHERE SrPackage.IsPackageDeleted IS NULL AND SrPackage.SrPackageStateID NOT IN (95,98) AND  SrHeader.srOrderID = {0} AND srHeader.LocationID = {1}"
        SQL &= " ORDER BY QwPackage.Title, Description"
        SQL = String.Format(SQL, WorkOrder.WorkOrderID, GetLocationID())

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        Return ParseCannedJobsDataTable(Results)
    End Function

    ''' <summary>
    ''' Method used to loop over a datatable of results and build a list of CannedJobItems
    ''' </summary>
    ''' <param name="Results">A datatable containing the results</param>
    ''' <returns>Returns a list of CannedJobItems</returns>
    Private Function ParseCannedJobsDataTable(Results As DataTable) As List(Of CannedJobItem)
        Dim CannedJobs As New List(Of CannedJobItem)
        For Each RowItem As DataRow In Results.Rows
            Dim CannedJob As New CannedJobItem
            CannedJob.CannedJobID = RowItem("CannedJobID")
            CannedJob.Name = RowItem("Name")
            CannedJob.Description = RowItem("Description")
            CannedJob.CategoryID = CheckDbNull(RowItem("CategoryID"), String.Empty)
            CannedJob.Category = CheckDbNull(RowItem("Category"), String.Empty)
            CannedJob.DisplayName = CannedJob.Name & " - " & CannedJob.Description
            CannedJobs.Add(CannedJob)
        Next
        Return CannedJobs
    End Function

    Public Overrides Function GetCategories() As List(Of KeyValuePair(Of String, String))
        Dim SQL As String = String.Empty
        SQL = "SELECT QwPackageTypeId, TypeName FROM QwPackageType ORDER BY TypeName"
        Return _DatabaseConnection.FillKeyValuePairList(SQL)
    End Function
#End Region

    Public Overrides Function GetCustomer(Customer As CustomerItem) As CustomerItem
        Dim Results As CustomerItem = Nothing
        If Customer.CustomerID <> String.Empty Then
            Dim SQL As String = String.Empty
            SQL = "SELECT        cm.UniqueId AS CustomerID, ISNULL(Customer.CompanyName, '') AS Company, ISNULL(cm.NameLast, '') AS LastName, ISNULL(cm.NameFirst, '') AS FirstName,                          " & vbNewLine
            SQL &= "		                               ISNULL(CustomerAddress.Address1, '') AS Address, ISNULL(CustomerAddress.Address2, '')                          " & vbNewLine
            SQL &= "		                                AS Address2, ISNULL(CustomerAddress.City, '') AS City, ISNULL(CustomerAddress.State, '') AS State, ISNULL(CustomerAddress.Zipcode, '') AS Zip," & vbNewLine
            SQL &= "			                            COALESCE((SELECT     TOP 1    Contact.ContactData" & vbNewLine
            SQL &= "             	                            FROM            Contact INNER JOIN" & vbNewLine
            SQL &= "             								                            ContactCustomerMemberXref ON Contact.ContactId = ContactCustomerMemberXref.ContactId" & vbNewLine
            SQL &= "             	                            WHERE ContactTypeID = 'Email' AND ContactCustomerMemberXref.CustomerMemberID = cm.CustomerMemberID AND ContactCustomerMemberXref.CustomerID = cm.CustomerID), '') AS Email" & vbNewLine
            SQL &= "		                            FROM CustomerMember cm INNER JOIN" & vbNewLine
            SQL &= "				                            Customer ON cm.CustomerId = Customer.CustomerId LEFT OUTER JOIN" & vbNewLine
            SQL &= "				                            CustomerAddress ON Customer.CustomerId = CustomerAddress.CustomerId AND CustomerAddress.CustomerAddressId = 'PRIMARY'				" & vbNewLine
            SQL &= "		                            WHERE cm.UniqueId = '{0}'"
            SQL = String.Format(SQL, Customer.CustomerID.toParam())

            Dim Result As DataTable = _DatabaseConnection.FillDataTable(SQL)
            If Result.Rows.Count = 1 Then
                Dim RowItem As DataRow = Result.Rows(0)
                Results = New CustomerItem
                Results.CustomerID = Customer.CustomerID
                Results.Company = RowItem("Company")
                Results.FirstName = RowItem("FirstName")
                Results.LastName = RowItem("LastName")
                Results.Address = RowItem("Address")
                Results.City = RowItem("City")
                Results.State = RowItem("State")
                Results.Zip = RowItem("Zip")
                Results.Email = RowItem("Email")
            End If
        End If
        Return Results
    End Function
    Public Overrides Function GetCustomersFromPhone(PhoneNumber As PhoneNumberItem, LimitToFirstFound As Boolean) As System.Collections.Generic.List(Of CustomerItem)
        Dim Customers As New List(Of CustomerItem)
        PhoneNumber.PhoneNumber = RemoveNonNumeric(PhoneNumber.PhoneNumber)
        If PhoneNumber.PhoneNumber.Length = 10 Then
            Dim SQL As String = String.Empty
            SQL &= " SELECT        CAST(CustomerMember.UniqueId AS nvarchar(50)) AS CustID"
            SQL &= " FROM            Contact INNER JOIN"
            SQL &= "                          ContactCustomerMemberXref ON Contact.ContactId = ContactCustomerMemberXref.ContactId INNER JOIN"
            SQL &= "                          CustomerMember ON ContactCustomerMemberXref.CompanyId = CustomerMember.CompanyId AND ContactCustomerMemberXref.CustomerId = CustomerMember.CustomerId AND "
            SQL &= "                          ContactCustomerMemberXref.CustomerMemberId = CustomerMember.CustomerMemberId"
            SQL &= " WHERE ContactData = '{0}'"
            Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, PhoneNumber.PhoneNumber.toParam()))
            For Each RowItem As DataRow In Results.Rows
                Customers.Add(GetCustomer(New CustomerItem(RowItem("CustID"))))
                If LimitToFirstFound Then
                    Exit For
                End If
            Next
        End If

        Return Customers
    End Function

    Public Overrides Function GetCustomerFromVehicle(Vehicle As VehicleItem) As CustomerItem
        Dim Customer As CustomerItem = Nothing
        If Vehicle IsNot Nothing Then
            Dim SQL As String = String.Empty
            SQL &= " SELECT        ISNULL(CAST(CustomerMember.UniqueId AS nvarchar(50)), '') AS CustomerID"
            SQL &= " FROM            Customer INNER JOIN"
            SQL &= "                          CustomerMember ON Customer.CompanyId = CustomerMember.CompanyId AND Customer.CustomerId = CustomerMember.CustomerId INNER JOIN"
            SQL &= "                          CustomerVehicle ON Customer.CompanyId = CustomerVehicle.CompanyId AND Customer.CustomerId = CustomerVehicle.CustomerId"
            SQL &= " WHERE        (CustomerMember.IsPrimary = 1) AND CustomerVehicle.UniqueID = '{0}'"
            SQL = String.Format(SQL, Vehicle.VehicleID.toParam())
            Dim CustomerID As String = _DatabaseConnection.Scalar(SQL)
            If Not String.IsNullOrWhiteSpace(CustomerID) Then
                Customer = GetCustomer(New CustomerItem(CustomerID))
            End If
        End If

        Return Customer
    End Function

    Public Overrides Function GetCustomerPhones(Customer As CustomerItem) As System.Collections.Generic.List(Of PhoneNumberItem)
        Dim PhoneNumbers As New List(Of PhoneNumberItem)

        Dim SQL As String = String.Empty
        SQL &= " SELECT  Contact.ContactId AS PhoneID, PhoneType AS PhoneType,  ISNULL(ContactData, '') AS PhoneNumber, ISNULL(PhoneExtension, '') AS Extension"
        SQL &= " 		FROM CustomerMember INNER JOIN ContactCustomerMemberXref ON CustomerMember.CustomerId = ContactCustomerMemberXref.CustomerId AND CustomerMember.CustomerMemberId = ContactCustomerMemberXref.CustomerMemberId INNER JOIN Contact ON ContactCustomerMemberXref.ContactId = Contact.ContactId"
        SQL &= " 		WHERE CustomerMember.UniqueId = '{0}' AND Contact.ContactTypeId = 'Phone'"
        SQL = String.Format(SQL, Customer.CustomerID.toParam())

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each PhoneRow As DataRow In Results.Rows
            Dim Phone As New PhoneNumberItem
            Phone.PhoneID = PhoneRow.Item("PhoneID").ToString
            Phone.PhoneType = PhoneRow.Item("PhoneType")
            Phone.Extension = PhoneRow.Item("Extension")
            Phone.PhoneNumber = RemoveNonNumeric(PhoneRow.Item("PhoneNumber"))
            If Phone.PhoneType = Settings("BOT.MessageManager.sMobileTitle1") Then
                Phone.IsPrimarySMS = True
            ElseIf Phone.PhoneType = Settings("BOT.MessageManager.sMobileTitle2") Then
                Phone.IsSecondarySMS = True
            End If
            PhoneNumbers.Add(Phone)
        Next
        Return PhoneNumbers
    End Function

#End Region

#Region "Save Methods"

#End Region

End Class
