Imports EvdaTo.DTO
Partial Public Class ShopManagementCymeRio
    Inherits ShopManagement


#Region "Get DbVersion Methods"
    Public Overrides Sub UpdateBotDbVersion(Version As Integer)
        _DatabaseConnection.Execute("UPDATE  BOT_DbVersion SET VersionNumber = " & Version)
    End Sub
    Public Overrides Function GetBotDbVersion() As Integer
        Return _DatabaseConnection.Scalar("SELECT TOP 1 VersionNumber FROM BOT_DbVersion")
    End Function
#End Region

#Region "Delete Methods"
    Public Overrides Sub DeleteTextMessageTemplate(inID As String)
        Dim SqlString As String = "DELETE FROM dbo.BOT_Text_Template WHERE TemplateID = '" & Parameter(inID) & "'"
        _DatabaseConnection.Execute(SqlString)
    End Sub
#End Region

#Region "Get Appointment Methods"
    Private Function ParseAppointmentsDataTable(Results As DataTable) As List(Of AppointmentItem)
        'translate the datatable into objects
        Dim objList As New List(Of AppointmentItem)

        For Each appt As DataRow In Results.Rows
            Dim objItem = New AppointmentItem
            objItem.AppointmentID = appt("AppointmentID")
            Dim ApptDate = CDate(appt("AppointmentDate"))
            Dim StartTime = CDate(If(IsDBNull(appt("StartTime")), New Date(ApptDate.Year, ApptDate.Month, ApptDate.Day, 8, 0, 0), appt("StartTime")))
            objItem.AppointmentDate = New Date(ApptDate.Year, ApptDate.Month, ApptDate.Day, StartTime.Hour, StartTime.Minute, StartTime.Second)
            objItem.Hours = Math.Round(If(IsDBNull(appt("ScheduledHours")), 1, appt("ScheduledHours")), 2)
            objItem.Note = CheckDbNull(appt("Note"), String.Empty)
            objItem.Category = CheckDbNull(appt("Category"), String.Empty)

            If Not IsDBNull(appt("CustomerID")) AndAlso (appt("CustomerID") > 0) Then
                Dim cust = New CustomerItem
                cust.CustomerID = appt("CustomerID")
                cust.Company = CheckDbNull(appt("Company"), String.Empty)
                cust.FirstName = CheckDbNull(appt("FirstName"), String.Empty)
                cust.LastName = CheckDbNull(appt("LastName"), String.Empty)
                objItem.Customer = cust
            End If

            If Not IsDBNull(appt("VehicleID")) AndAlso (appt("VehicleID") > 0) Then
                Dim veh = New VehicleItem
                veh.VehicleID = appt("VehicleID")
                veh.Year = CheckDbNull(appt("VehicleYear"), String.Empty)
                veh.Make = CheckDbNull(appt("VehicleMake"), String.Empty)
                veh.Model = CheckDbNull(appt("VehicleModel"), String.Empty)
                objItem.Vehicle = veh
            End If

            objList.Add(objItem)
        Next

        Return objList
    End Function

    Public Overrides Function GetAppointments(Customer As CustomerItem) As List(Of AppointmentItem)
        Return GetAppointments(Customer, New Date(1970, 1, 1))
    End Function

    Public Overrides Function GetAppointments(Customer As CustomerItem, StartDate As Date) As List(Of AppointmentItem)
        Dim SQL = String.Empty
        SQL &= " SELECT AppointmentID,"
        SQL &= " 	Customer.CustomerID, Vehicle.VehicleID, "
        SQL &= " 	ISNULL(Customer.NameLast, '') AS LastName, "
        SQL &= " 	ISNULL(Customer.NameFirst, '') AS FirstName, "
        SQL &= " 	ISNULL(Customer.BusName,'') AS Company, "
        SQL &= " 	Appointment.JobName AS Note, "
        SQL &= "    Appointment.AppointmentDate, "
        SQL &= "    Appointment.StartTime, "
        SQL &= "    Appointment.EndTime, "
        SQL &= "    CAST(DateDiff(minute, Appointment.StartTime, Appointment.EndTime) AS decimal(9,2)) / 60 AS ScheduledHours, "
        SQL &= " 	Appointment.ServiceCategory AS Category, "
        SQL &= " 	ISNULL(Vehicle.Year, '') AS VehicleYear, "
        SQL &= " 	ISNULL(Vehicle.Make, '') AS VehicleMake, "
        SQL &= " 	ISNULL(Vehicle.Model, '') AS VehicleModel, "
        SQL &= " 	ISNULL(TimeOfDay,'') AS TimeOfDay "
        SQL &= "   FROM  Appointment "
        SQL &= "   LEFT OUTER JOIN Customer ON Appointment.CustomerID = Customer.CustomerID "
        SQL &= "   LEFT OUTER JOIN Vehicle ON Appointment.VehicleID = Vehicle.VehicleID  "
        SQL &= "   WHERE Appointment.Deleted = 0 "
        SQL &= "     And AppointMent.CustomerID = '{0}' "
        SQL &= "     and Appointment.AppointmentDate >= '{1} 00:00:00'  "


        Return ParseAppointmentsDataTable(
            _DatabaseConnection.FillDataTable(
            String.Format(SQL, Parameter(Customer.CustomerID), StartDate.ToString("yyyy-MM-dd"))))
    End Function

    Public Overrides Function GetAppointments(StartDate As Date, EndDate As Date) As List(Of AppointmentItem)
        Dim SQL = String.Empty
        SQL &= " SELECT AppointmentID,"
        SQL &= " 	Customer.CustomerID, Vehicle.VehicleID,"
        SQL &= " 	ISNULL(Customer.NameLast, '') AS LastName,"
        SQL &= " 	ISNULL(Customer.NameFirst, '') AS FirstName, "
        SQL &= " 	ISNULL(Customer.BusName,'') AS Company, "
        SQL &= " 	Appointment.JobName AS Note, "
        SQL &= "     Appointment.AppointmentDate, "
        SQL &= "    Appointment.StartTime, "
        SQL &= "    Appointment.EndTime, "
        SQL &= "    CAST(DateDiff(minute, Appointment.StartTime, Appointment.EndTime) AS decimal(9,2)) / 60 AS ScheduledHours, "
        SQL &= " 	Appointment.ServiceCategory AS Category,"
        SQL &= " 	ISNULL(Vehicle.Year, '') AS VehicleYear,"
        SQL &= " 	ISNULL(Vehicle.Make, '') AS VehicleMake,"
        SQL &= " 	ISNULL(Vehicle.Model, '') AS VehicleModel,"
        SQL &= " 	TimeOfDay"
        SQL &= "   FROM  Appointment "
        SQL &= "   LEFT OUTER JOIN Customer ON Appointment.CustomerID = Customer.CustomerID "
        SQL &= "   LEFT OUTER JOIN Vehicle ON Appointment.VehicleID = Vehicle.VehicleID  "
        SQL &= "   WHERE Appointment.Deleted = 0"
        SQL &= "     And AppointmentDate BETWEEN '{0} 0:0:0' AND '{1} 23:59:59'"

        Return ParseAppointmentsDataTable(
            _DatabaseConnection.FillDataTable(
            String.Format(SQL, StartDate.ToString("yyyy-MM-dd"), EndDate.ToString("yyyy-MM-dd"))))
    End Function

#End Region

#Region "Get Category Methods"
    Public Overrides Function GetCategories() As List(Of Generic.KeyValuePair(Of String, String))
        Return _DatabaseConnection.FillKeyValuePairList(
               "SELECT [ServiceCategoryId] ,[Name] FROM dbo.ServiceCategory")
    End Function
#End Region

#Region "Get Customer Methods"

    Public Overrides Function GetCustomer(Customer As CustomerItem) As CustomerItem
        Dim custRev As CustomerItem = Nothing

        'return NULL object if ID is not numeric 
        If Not IsNumeric(Customer.CustomerID) Then Return custRev

        'get the basic customer information
        Dim SQL = String.Empty
        SQL &= " SELECT isNull(c.NameFirst, '') AS FirstName,"
        SQL &= " 		isNull(c.NameLast, '') AS LastName,"
        SQL &= " 	    isNull(c.BusName, '') AS Company,"
        SQL &= " 	    isNull(c.Address1, '') AS [Address],"
        SQL &= " 	    isNull(c.City, '') AS City,"
        SQL &= " 		isNull(c.State, '') AS [State],"
        SQL &= " 		case c.Zip WHEN '00000-000' THEN '' ELSE '  ' + isNull(c.Zip, '') end AS Zip,"
        SQL &= " 		isNull(c.Email, '') AS Email"
        SQL &= " 	FROM dbo.Customer c"
        SQL &= " WHERE c.CustomerID = {0}"
        SQL = String.Format(SQL, Customer.CustomerID)

        'execute sql and parse result
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If dt.Rows.Count = 1 Then
            Dim row As DataRow = dt.Rows(0)
            'Build customer object
            custRev = New CustomerItem
            With custRev
                .CustomerID = Customer.CustomerID
                .Company = row("Company")
                .FirstName = row("FirstName")
                .LastName = row("LastName")
                .Address = row("Address")
                .City = row("City")
                .State = row("State")
                .Zip = row("Zip")
                .Email = row("Email")
            End With
        End If

        'return customer data
        Return custRev
    End Function


    Public Overrides Function GetCustomersFromPhone(Phone As PhoneNumberItem, LimitToFirstFound As Boolean) As List(Of CustomerItem)
        Dim CustRev As New List(Of CustomerItem)

        If Phone.PhoneNumber.Length = 10 Then
            Dim phoneNumber = "(" & Phone.PhoneNumber.Substring(0, 3) & ") " & Phone.PhoneNumber.Substring(3, 3) &
               "-" & Phone.PhoneNumber.Substring(6, 4)

            Dim SQL = String.Empty
            SQL &= " SELECT  [CustomerID]"
            SQL &= "   FROM [dbo].[Customer]"
            SQL &= "   WHERE Phone = '{0}' OR  BusPhone = '{0}' OR Cell = '{0}'"

            'execute the sql statement from above.
            Dim CustomerFromPhoneNumber As DataTable = _DatabaseConnection.FillDataTable((String.Format(SQL, toParam(phoneNumber))))

            'Process each customer that matches the phone number that was passed in.
            For Each drCustomer As DataRow In CustomerFromPhoneNumber.Rows
                CustRev.Add(GetCustomer(New CustomerItem(drCustomer("CustomerID"))))
                If LimitToFirstFound Then Exit For
            Next


        End If
        Return CustRev
    End Function

#End Region

#Region "Get CustomerPhone Methods"
    Public Overrides Function GetCustomerPhones(Customer As CustomerItem) As List(Of PhoneNumberItem)
        Dim OutPhones As New List(Of PhoneNumberItem)
        Dim SQL = String.Empty
        SQL &= " SELECT [Phone] ,[BusPhone] ,[Cell] ,[Pager]"
        SQL &= "   FROM dbo.Customer WHERE CustomerID = '{0}'"
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, Parameter(Customer.CustomerID)))

        If dt.Rows.Count > 0 Then
            Dim row As DataRow = dt.Rows(0)
            For Each fld As String In GetPhoneDescriptions()
                If Not IsDBNull(row(fld)) AndAlso Not String.IsNullOrWhiteSpace(row(fld)) Then
                    Dim Ph = New PhoneNumberItem()
                    Ph.PhoneID = fld
                    Ph.PhoneType = fld
                    Ph.PhoneNumber = RemoveNonNumeric(row(fld))
                    If Ph.PhoneType = Settings("BOT.MessageManager.sMobileTitle1") Then
                        Ph.IsPrimarySMS = True
                    ElseIf Ph.PhoneType = Settings("BOT.MessageManager.sMobileTitle2") Then
                        Ph.IsSecondarySMS = True
                    End If

                    OutPhones.Add(Ph)
                End If
            Next
        End If

        Return OutPhones
    End Function

    Public Overrides Function GetCustomers(SearchText As String) As List(Of CustomerItem)
        Dim CustRev As New List(Of CustomerItem)
        Dim SQL = String.Empty
        SQL &= " DECLARE @SearchText nvarchar(255) "
        SQL &= " SET @SearchText = '{0}%' "
        SQL &= " SELECT c.CustomerID, "
        SQL &= "    isNull(c.NameFirst, '') AS FirstName, "
        SQL &= "  	isNull(c.NameLast, '') AS LastName, "
        SQL &= "  	isNull(c.BusName, '') AS Company, "
        SQL &= "  	isNull(c.Address1, '') AS [Address], "
        SQL &= "  	isNull(c.City, '') AS City, "
        SQL &= "  	isNull(c.State, '') AS [State], "
        SQL &= "  	case c.Zip WHEN '00000-000' THEN '' ELSE '  ' + isNull(c.Zip, '') end AS Zip, "
        SQL &= "  	isNull(c.Email, '') AS Email "
        SQL &= "  FROM dbo.Customer c "
        SQL &= "  WHERE (c.NameLast + ', ' + c.NameFirst LIKE @Searchtext OR c.BusName LIKE @Searchtext) "
        SQL &= "  ORDER BY C.NameLast, c.NameFirst, c.BusName "

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, Parameter(SearchText)))
        For Each row As DataRow In dt.Rows
            Dim Customer = New CustomerItem
            Customer.CustomerID = row("CustomerID")
            Customer.Company = row("Company")
            Customer.FirstName = row("FirstName")
            Customer.LastName = row("LastName")
            Customer.Address = row("Address")
            Customer.City = row("City")
            Customer.State = row("State")
            Customer.Zip = row("Zip")
            Customer.Email = row("Email")
            CustRev.Add(Customer)
        Next
        Return CustRev
    End Function

#End Region

#Region "Get Employee Methods"
    Public Overrides Function GetEmployees() As List(Of EmployeeItem)
        'load employee information
        Dim EmpRev As New List(Of EmployeeItem)
        Dim SQL = String.Empty
        SQL &= " SELECT  [EmployeeID]"
        SQL &= "       ,[UserEmployeeID]"
        SQL &= "       ,[Name]"
        SQL &= "       ,[DeletedBy]"
        SQL &= "   FROM dbo.Employee WHERE EmployeeID > 0 AND DELETEDBy IS NULL"
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each row As DataRow In dt.Rows
            Dim item = New EmployeeItem
            item.LastName = row("Name")
            item.Name = item.LastName
            item.EmployeeID = row("EmployeeID")
            EmpRev.Add(item)
        Next
        Return EmpRev
    End Function
#End Region

#Region "Get TeamChat methods"
    Public Overrides Function GetTeamChatMostRecent() As TeamChatItem
        Dim chatRev = New TeamChatItem
        Dim SqlStatement As String = String.Empty
        SqlStatement &= " SELECT    TOP 1 TeamChatID, SentFromUserID, SentToUserID, MessageText, DateTimeStamp, ISNULL(dbo.Employee.[Name], '') AS SentFromUserName"
        SqlStatement &= "   FROM dbo.BOT_Mobile_TeamChat LEFT OUTER JOIN"
        SqlStatement &= "        dbo.Employee ON dbo.BOT_Mobile_TeamChat.SentFromUserID = dbo.Employee.EmployeeId"
        SqlStatement &= "   WHERE BOT_Mobile_TeamChat.IsDeleted = 0  "
        SqlStatement &= "   ORDER BY DateTimeStamp DESC"
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SqlStatement)
        If (dt.Rows.Count > 0) Then
            Dim row = dt.Rows(0)
            chatRev.TeamChatID = row("TeamChatID")
            If (CheckDbNull(row("SentFromUserID"), String.Empty).ToString <> String.Empty) Then
                chatRev.SentFromUser = New EmployeeItem(row("SentFromUserID"))
                chatRev.SentFromUser.Name = CheckDbNull(row("SentFromUserName"), String.Empty)
            End If
            If (CheckDbNull(row("SentToUserID"), String.Empty).ToString <> String.Empty) Then
                chatRev.SentToUser = New EmployeeItem(row("SentToUserID"))
            End If
            chatRev.MessageText = CheckDbNull(row("MessageText"), String.Empty)
            chatRev.DateTimeStamp = CType(CheckDbNull(row("DateTimeStamp"), Date.Now), Date)
        End If

        Return chatRev
    End Function

#End Region

#Region "Get Phone methods"
    Public Overrides Function GetPhoneDescriptions() As List(Of String)
        Dim Results = New List(Of String)
        For Each item As String In {"Phone", "BusPhone", "Cell"}
            Results.Add(item)
        Next
        Return Results
    End Function

#End Region

#Region "Get Recommendations"
    Private Function ParseRecommendationsDataTable(Results As DataTable) As List(Of RecommendationItem)
        'translate the datatable into objects
        Dim objList As New List(Of RecommendationItem)
        For Each recom As DataRow In Results.Rows
            Dim objItem = New RecommendationItem
            objItem.RecommendationID = recom("RecommendationID")
            objItem.RecommendText = CheckDbNull(recom("RecommendText"), String.Empty)
            objItem.RecommendDate = recom("RecommendDate")
            objItem.CategoryID = CheckDbNull(recom("CategoryID"), String.Empty)
            objItem.Category = CheckDbNull(recom("Category"), String.Empty)

            'Set customer
            If CheckDbNull(recom("CustomerID"), 0) > 0 Then
                Dim cust = New CustomerItem
                cust.CustomerID = recom("CustomerID")
                cust.Company = CheckDbNull(recom("Company"), String.Empty)
                cust.FirstName = CheckDbNull(recom("FirstName"), String.Empty)
                cust.LastName = CheckDbNull(recom("LastName"), String.Empty)
                objItem.Customer = cust
            End If

            If CheckDbNull(recom("VehicleID"), 0) > 0 Then
                Dim veh = New VehicleItem
                veh.VehicleID = recom("VehicleID")
                veh.Year = CheckDbNull(recom("VehicleYear"), String.Empty)
                veh.Make = CheckDbNull(recom("VehicleMake"), String.Empty)
                veh.Model = CheckDbNull(recom("VehicleModel"), String.Empty)
                objItem.Vehicle = veh
            End If

            objList.Add(objItem)
        Next

        Return objList
    End Function

    Public Overrides Function GetRecommendations(Vehicle As VehicleItem) As List(Of RecommendationItem)

        Dim SQL = String.Empty
        SQL &= " SELECT RecID AS RecommendationID "
        SQL &= " 		,RecommendedDate AS RecommendDate"
        SQL &= " 		,[Description] AS RecommendText"
        SQL &= " 		,R.Category AS CategoryID"
        SQL &= " 		,SC.[Name] AS Category"
        SQL &= " 		,C.CustomerID"
        SQL &= " 		,isNull(C.NameFirst, '') AS FirstName"
        SQL &= " 		,isNull(C.NameLast, '') AS LastName"
        SQL &= " 		,R.VehicleID"
        SQL &= " 		,isNull(c.BusName, '') AS Company"
        SQL &= " 		,R.VehicleID"
        SQL &= " 		,ISNULL(V.Year, '') AS VehicleYear"
        SQL &= " 		,ISNULL(V.Make, '') AS VehicleMake"
        SQL &= " 		,ISNULL(V.Model, '') AS VehicleModel"
        SQL &= " 	FROM dbo.Recommendation R"
        SQL &= " 	INNER JOIN dbo.Vehicle V on V.VehicleID = R.VehicleID"
        SQL &= " 	INNER JOIN dbo.Customer C on C.CustomerID = V.CustomerID"
        SQL &= " 	LEFT OUTER JOIN ServiceCategory SC ON SC.ServiceCategoryId = R.Category"
        SQL &= " 	WHERE R.VehicleID = '{0}'"
        SQL &= " 	Order By RecommendedDate"

        Return _
            ParseRecommendationsDataTable(
            _DatabaseConnection.FillDataTable(String.Format(SQL, Parameter(Vehicle.VehicleID))))
    End Function

    Public Overrides Function GetRecommendations(StartDate As Date, EndDate As Date) As List(Of RecommendationItem)
        Dim SQL = String.Empty
        SQL &= " SELECT RecID AS RecommendationID "
        SQL &= " 		,RecommendedDate AS RecommendDate"
        SQL &= " 		,[Description] AS RecommendText"
        SQL &= " 		,R.Category AS CategoryID"
        SQL &= " 		,SC.[Name] AS Category"
        SQL &= " 		,C.CustomerID"
        SQL &= " 		,isNull(C.NameFirst, '') AS FirstName"
        SQL &= " 		,isNull(C.NameLast, '') AS LastName"
        SQL &= " 		,R.VehicleID"
        SQL &= " 		,isNull(c.BusName, '') AS Company"
        SQL &= " 		,R.VehicleID"
        SQL &= " 		,ISNULL(V.Year, '') AS VehicleYear"
        SQL &= " 		,ISNULL(V.Make, '') AS VehicleMake"
        SQL &= " 		,ISNULL(V.Model, '') AS VehicleModel"
        SQL &= " 	FROM dbo.Recommendation R"
        SQL &= " 	INNER JOIN dbo.Vehicle V on V.VehicleID = R.VehicleID"
        SQL &= " 	INNER JOIN dbo.Customer C on C.CustomerID = V.CustomerID"
        SQL &= " 	LEFT OUTER JOIN ServiceCategory SC ON SC.ServiceCategoryId = R.Category"
        SQL &= " 	WHERE RecommendedDate BETWEEN '{0} 0:0:0' AND '{1} 23:59:00'  "
        SQL &= " 	Order By RecommendedDate"
        Return _
            ParseRecommendationsDataTable(
            _DatabaseConnection.FillDataTable(
            String.Format(SQL, StartDate.ToString("yyyy-MM-dd"), EndDate.ToString("yyyy-MM-dd"))))
    End Function

#End Region

#Region "Get Settings Methods"

    Protected Overrides Function GetSettings(SettingsDictionary As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Dim Rows = _DatabaseConnection.FillDataTable(
            "SELECT [key], [VALUE] FROM dbo.SharedSettings WHERE [Key] LIKE 'BOT.%'").Rows

        'Load the system settings into a dictionary object.  Allows for efficient access to the Values.
        For Each row As DataRow In Rows
            If (SettingsDictionary.ContainsKey(row("Key"))) Then
                SettingsDictionary(row("Key")) = row("Value")
            End If
        Next

        Return SettingsDictionary
    End Function
#End Region

End Class
