' Reads and writes the shop database by building SQL text and running it through the inherited
' _DatabaseConnection, turning the result rows into the CustomerItem, AppointmentItem,
' EmployeeItem, TeamChatItem and RecommendationItem types. String values placed inside quoted SQL
' literals are mostly passed through Replace to double apostrophes first. The two private parsers
' turn a result table into a list, and they rely on the column aliases chosen by the queries that
' feed them. Several lookups call GetCustomer once per row, so a large result set issues one extra
' query per row.
Imports EvdaTo.BOTCommunications

Partial Public Class ShopManagementROWriterSQL
    Inherits ShopManagement

#Region "Variables"
#End Region

#Region "Properties"
#End Region

#Region "Methods"
#Region "Database"


    ''' <summary>
    ''' The statement has no WHERE clause, so every row in BOT_DbVersion gets the new number.
    ''' Version is an Integer, so it is concatenated into the SQL without quotes.
    ''' </summary>
    Public Overrides Sub UpdateBotDbVersion(Version As Integer)
        _DatabaseConnection.Execute("UPDATE  BOT_DbVersion SET VersionNumber = " & Version)

    End Sub

    Public Overrides Function GetBotDbVersion() As Integer
        ' TOP 1 has no ORDER BY, so if the table holds several rows, which one is read is not
        ' fixed. The scalar result is converted to Integer on return.
        Return _DatabaseConnection.Scalar("SELECT TOP 1 VersionNumber FROM BOT_DbVersion")
    End Function
    Public Overrides Sub DeleteTextMessageTemplate(TemplateID As String)
        ' Doubling each apostrophe keeps the ID inside the quoted literal; for example, an ID of
        ' O'B becomes 'O''B'. Every row with that TemplateID is deleted.
        Dim Sql As String = "DELETE FROM BOT_Text_Template WHERE TemplateID = '" & Replace(TemplateID, "'", "''") & "'"
        _DatabaseConnection.Execute(Sql)
    End Sub


#End Region
#Region "Appointments"
    ''' <summary>
    ''' Expects the columns aliased by the GetAppointments queries: AppointmentID, AppointmentDate,
    ''' Time, ScheduledHours, Note, CustomerID and its name columns, and VehicleID and its vehicle
    ''' columns.
    ''' </summary>
    Private Function ParseAppointmentsDataTable(Results As DataTable) As List(Of AppointmentItem)
        Dim Appointments As New List(Of AppointmentItem)
        For Each CurrentRow As DataRow In Results.Rows
            Dim temp As New AppointmentItem
            'first set the row id. if there are any problems with the data, we'll be able to locate the row with the error
            temp.AppointmentID = CurrentRow("AppointmentID").ToString

            ' When a time is present, only the date part of this value survives, because the
            ' assignment after the time parsing overwrites it.
            temp.AppointmentDate = CurrentRow("AppointmentDate")

            ' Time is expected to start with the meridiem letter. For example, "P9:30" becomes
            ' "9:30 PM". A DBNull or empty Time leaves the date as read.
            Dim TimeVal As String = Utilities.CheckDbNull(CurrentRow("Time"), String.Empty).ToString
            If String.IsNullOrWhiteSpace(TimeVal) = False Then
                Dim lChar As String = TimeVal.Substring(0, 1)
                ' Replace removes every occurrence of the leading letter, not only the first one,
                ' before the meridiem suffix is added.
                TimeVal = TimeVal.Replace(lChar, String.Empty)
                TimeVal &= String.Format(" {0}M", lChar)
                ' The rebuilt text is parsed with the current culture's date rules, using the
                ' short date string of the value read above.
                temp.AppointmentDate = DateTime.Parse(temp.AppointmentDate.ToShortDateString & " " & TimeVal)
            End If

            temp.Hours = Utilities.CheckDbNull(CurrentRow("ScheduledHours"), 0)
            temp.Note = Utilities.CheckDbNull(CurrentRow("Note"), String.Empty)

            ' A missing or empty CustomerID leaves temp.Customer unset. Because of the LEFT OUTER
            ' JOIN, the name columns may be DBNull even when the ID is present.
            If Utilities.CheckDbNull(CurrentRow("CustomerID"), String.Empty) <> String.Empty Then
                Dim CurrentCustomer As New CustomerItem
                CurrentCustomer.CustomerID = CurrentRow("CustomerID")
                If IsDBNull(CurrentRow("FirstName")) = False Then
                    CurrentCustomer.FirstName = CurrentRow("FirstName")
                End If
                If IsDBNull(CurrentRow("LastName")) = False Then
                    CurrentCustomer.LastName = CurrentRow("LastName")
                End If
                If IsDBNull(CurrentRow("Company")) = False Then
                    ' A business name that only repeats "Last, First" is dropped. For example,
                    ' with LastName Smith and FirstName Ann, a Company of "Smith, Ann" leaves
                    ' Company unset.
                    If CurrentRow("Company").ToString.Trim = CurrentCustomer.LastName & ", " & CurrentCustomer.FirstName Then
                    Else
                        CurrentCustomer.Company = CurrentRow("Company")
                    End If
                End If
                temp.Customer = CurrentCustomer
            End If
            If Utilities.CheckDbNull(CurrentRow("VehicleID"), String.Empty) <> String.Empty Then
                Dim CurrentVehicle As New VehicleItem
                CurrentVehicle.VehicleID = CurrentRow("VehicleID")
                ' VehicleYear is already trimmed and made non-null by the COALESCE in the query.
                CurrentVehicle.Year = Utilities.CheckDbNull(CurrentRow("VehicleYear"), String.Empty)
                If IsDBNull(CurrentRow("VehicleMake")) = False Then
                    CurrentVehicle.Make = CurrentRow("VehicleMake")
                End If
                If IsDBNull(CurrentRow("VehicleModel")) = False Then
                    CurrentVehicle.Model = CurrentRow("VehicleModel")
                End If
                temp.Vehicle = CurrentVehicle
            End If
            Appointments.Add(temp)
        Next

        Return Appointments
    End Function
    Public Overrides Function GetAppointments(Customer As CustomerItem) As List(Of AppointmentItem)
        ' A start date of 1 January 1970 means, in practice, every dated appointment for the
        ' customer.
        Return GetAppointments(Customer, New Date(1970, 1, 1))
    End Function
    Public Overrides Function GetAppointments(Customer As CustomerItem, StartDate As DateTime) As List(Of AppointmentItem)
        Dim Sql As String = String.Empty
        Sql &= "          SELECT Appoints.ROWID AS AppointmentID, Appoints.CUST_NO AS CustomerID, "
        Sql &= "          	Appoints.VEH_NO AS VehicleID,	"
        Sql &= "          	Customer.BNAME AS Company, "
        Sql &= "          	Customer.FNAME AS FirstName, Customer.LNAME AS LastName, "
        Sql &= "          	COALESCE(RTRIM(LTRIM(VEHICLE.Year)), '') AS VehicleYear,"
        Sql &= "          	Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel,"
        Sql &= "          	Appoints.DESC_LINES AS [Note], Appoints.Date AS AppointmentDate, "
        Sql &= "          	Appoints.HOURS AS ScheduledHours, Appoints.Time"
        Sql &= "          FROM Appoints LEFT OUTER JOIN"
        Sql &= " 				Customer ON Appoints.CUST_NO = Customer.CUST_NO LEFT OUTER JOIN"
        Sql &= " 				Vehicle ON Appoints.VEH_NO = Vehicle.VEH_NO"
        ' Placeholder {1} is the start date and {0} is the customer number. Because the date is
        ' written as a date with no time, the whole start day is included.
        Sql &= "          WHERE [Appoints].[Date] IS NOT NULL AND [Appoints].[Date] >= '{1}' AND Appoints.CUST_NO = '{0}'"
        Sql &= "          ORDER BY Appoints.Date "

        ' The time of day in StartDate is dropped by the yyyy-MM-dd format. Results come back in
        ' ascending date order.
        Return ParseAppointmentsDataTable(_DatabaseConnection.FillDataTable(String.Format(Sql, Replace(Customer.CustomerID, "'", "''"), StartDate.ToString("yyyy-MM-dd"))))
    End Function
    Public Overrides Function GetAppointments(StartDate As Date, EndDate As Date) As List(Of AppointmentItem)
        Dim Sql As String = String.Empty
        Sql &= "          SELECT Appoints.ROWID AS AppointmentID, Appoints.CUST_NO AS CustomerID, "
        Sql &= "          	Appoints.VEH_NO AS VehicleID,	"
        Sql &= "          	Customer.BNAME AS Company, "
        Sql &= "          	Customer.FNAME AS FirstName, Customer.LNAME AS LastName, "
        Sql &= "          	COALESCE(RTRIM(LTRIM(VEHICLE.Year)), '') AS VehicleYear,"
        Sql &= "          	Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel,"
        Sql &= "          	Appoints.DESC_LINES AS [Note], Appoints.Date AS AppointmentDate, "
        Sql &= "          	Appoints.HOURS AS ScheduledHours, Appoints.Time"
        Sql &= "          FROM Appoints LEFT OUTER JOIN"
        Sql &= " 				Customer ON Appoints.CUST_NO = Customer.CUST_NO LEFT OUTER JOIN"
        Sql &= " 				Vehicle ON Appoints.VEH_NO = Vehicle.VEH_NO"
        ' The range covers the whole of StartDate through 23:59:59 on EndDate, inclusive.
        Sql &= "          WHERE [Appoints].[Date] IS NOT NULL AND [Appoints].[Date] BETWEEN '{0} 00:00:00' AND '{1} 23:59:59'"
        Sql &= "          ORDER BY Appoints.Date "

        ' Only the date parts of StartDate and EndDate are used, so passing the same day for both
        ' returns that whole day.
        Return ParseAppointmentsDataTable(_DatabaseConnection.FillDataTable(String.Format(Sql, StartDate.ToString("yyyy-MM-dd"), EndDate.ToString("yyyy-MM-dd"))))
    End Function
#End Region
#Region "Category"
    Public Overrides Function GetCategories() As List(Of KeyValuePair(Of String, String))
        ' Returns only categories that are both active and not hidden, sorted by trimmed
        ' description. The first selected column is the category code and the second is its
        ' trimmed description.
        Return _DatabaseConnection.FillKeyValuePairList("SELECT Catagory, LTRIM(RTRIM(DESCRIPT)) FROM Catagory WHERE Inactive = 0 AND Hidden = 0  ORDER BY LTRIM(RTRIM(DESCRIPT))")
    End Function

#End Region

#Region "Customer"
    ''' <summary>
    ''' Looks up the customer by Customer.CustomerID only. The result is Nothing unless exactly one
    ''' row matches, so both zero and duplicate matches give Nothing.
    ''' </summary>
    Public Overrides Function GetCustomer(Customer As CustomerItem) As CustomerItem
        Dim R As CustomerItem = Nothing

        Dim Sql As String = String.Empty
        Sql &= " SELECT Customer.CUST_NO,  "
        Sql &= " 	Customer.FNAME, Customer.LNAME, "
        Sql &= " 	Customer.BNAME AS Company, Customer.Address, "
        Sql &= " 	Customer.City, Customer.State, Customer.Zip, "
        Sql &= " 	Customer.Email "
        Sql &= " FROM Customer "
        Sql &= " WHERE Customer.CUST_NO = '{0}' "
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(String.Format(Sql, Replace(Customer.CustomerID, "'", "''")))
        If DT.Rows.Count = 1 Then
            Dim CurrentRow As DataRow = DT.Rows(0)
            R = New CustomerItem
            R.CustomerID = CurrentRow("CUST_NO")
            If IsDBNull(CurrentRow("FNAME")) = False Then
                R.FirstName = CurrentRow("FNAME")
            End If
            If IsDBNull(CurrentRow("LNAME")) = False Then
                R.LastName = CurrentRow("LNAME")
            End If
            If IsDBNull(CurrentRow("Company")) = False Then
                ' FirstName and LastName have been read just above, so the "Last, First"
                ' comparison uses this row's own names.
                If CurrentRow("Company").ToString.Trim = R.LastName & ", " & R.FirstName Then
                Else
                    R.Company = CurrentRow("Company")
                End If
            End If
            If IsDBNull(CurrentRow("Address")) = False Then
                R.Address = CurrentRow("Address")
            End If
            If IsDBNull(CurrentRow("City")) = False Then
                R.City = CurrentRow("City")
            End If
            If IsDBNull(CurrentRow("State")) = False Then
                R.State = CurrentRow("State")
            End If
            If IsDBNull(CurrentRow("Zip")) = False Then
                R.Zip = CurrentRow("Zip")
            End If
            If IsDBNull(CurrentRow("Email")) = False Then
                R.Email = CurrentRow("Email")
            End If
        End If
        Return R
    End Function
    ''' <summary>
    ''' Strips non-digits from the caller's PhoneNumber object in place, so the caller sees the
    ''' change. Only a 10-digit result is searched; anything else returns an empty list.
    ''' </summary>
    Public Overrides Function GetCustomersFromPhone(PhoneNumber As PhoneNumberItem, LimitToFirstFound As Boolean) As List(Of CustomerItem)
        Dim r As New List(Of CustomerItem)
        PhoneNumber.PhoneNumber = Utilities.RemoveNonNumeric(PhoneNumber.PhoneNumber)
        If PhoneNumber.PhoneNumber.Length = 10 Then
            Dim Sql As String = String.Empty
            Sql &= "SELECT  CUST_NO AS CustomerID "
            Sql &= "FROM CUSTOMER "
            ' Each of the six slots is matched on its area code column and its number column
            ' together. The same area code and last-seven value are used for every slot.
            Sql &= "WHERE (AC1 = '{0}' AND PHONE1 = '{1}')  "
            Sql &= "	OR (AC2 = '{0}' AND PHONE2 = '{1}') "
            Sql &= "	OR (AC3 = '{0}' AND PHONE3 = '{1}') "
            Sql &= "	OR (AC4 = '{0}' AND PHONE4 = '{1}') "
            Sql &= "	OR (AC5 = '{0}' AND PHONE5 = '{1}') "
            Sql &= "	OR (AC6 = '{0}' AND PHONE6 = '{1}') "
            Dim DT As DataTable = _DatabaseConnection.FillDataTable(String.Format(Sql, PhoneNumber.GetAreaCode, PhoneNumber.GetLast7(True)))
            For Each currentrow As DataRow In DT.Rows
                ' Each matching customer number causes a separate GetCustomer query. With
                ' LimitToFirstFound set, the loop stops after the first row, and the row order is
                ' not fixed because the query has no ORDER BY.
                r.Add(GetCustomer(New CustomerItem(currentrow("CustomerID"))))
                If LimitToFirstFound Then Exit For
            Next
        End If

        Return r
    End Function
    ''' <summary>
    ''' Reads the first PhoneFields row and returns the slot numbers, as strings "1" to "6", whose
    ''' label equals either configured mobile title. A slot matching both titles is added twice, and
    ''' the method returns Nothing when PhoneFields is empty.
    ''' </summary>
    Private Function PhoneDescToFieldNumber() As List(Of String)
        Dim sql As String = "select * from phonefields"
        Dim fieldvals As DataTable = _DatabaseConnection.FillDataTable(sql)
        If fieldvals.Rows.Count > 0 Then
            Dim r As New List(Of String)
            For i As Integer = 1 To 6
                If Instance.Settings("BOT.MessageManager.sMobileTitle1") = fieldvals.Rows(0)("Phone" & i) Then
                    r.Add(i.ToString)
                End If
                If Instance.Settings("BOT.MessageManager.sMobileTitle2") = fieldvals.Rows(0)("Phone" & i) Then
                    r.Add(i.ToString)
                End If
            Next
            Return r
        End If
        Return Nothing
    End Function
    Public Overrides Function GetCustomerPhones(Customer As CustomerItem) As List(Of PhoneNumberItem)
        Dim r As New List(Of PhoneNumberItem)

        Dim Sql As String = String.Empty
        Sql &= " SELECT Customer.AC1, Customer.PHONE1, Customer.EXT1, PhoneFields.PHONE1 AS PDesc1, "
        Sql &= "        Customer.AC2, Customer.PHONE2, Customer.EXT2, PhoneFields.PHONE2 AS PDesc2, "
        Sql &= "        Customer.AC3, Customer.PHONE3, Customer.EXT3, PhoneFields.PHONE3 AS PDesc3, "
        Sql &= "        Customer.AC4, Customer.PHONE4, Customer.EXT4, PhoneFields.PHONE4 AS PDesc4, "
        Sql &= "        Customer.AC5, Customer.PHONE5, Customer.EXT5, PhoneFields.PHONE5 AS PDesc5, "
        Sql &= "        Customer.AC6, Customer.PHONE6, Customer.EXT6, PhoneFields.PHONE6 AS PDesc6 "
        ' Customer and PhoneFields are joined with no condition, so each PhoneFields row yields
        ' one result row; only the first is read below.
        Sql &= " FROM Customer, PhoneFields "
        Sql &= " WHERE Customer.CUST_NO = '{0}' "
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(String.Format(Sql, Replace(Customer.CustomerID, "'", "''")))
        If DT.Rows.Count > 0 Then
            Dim CurrentRow As DataRow = DT.Rows(0)
            For i As Integer = 1 To 6
                ' A slot is used only when its label, area code and number are all present; the
                ' extension may be missing.
                If IsDBNull(CurrentRow("PDesc" & i.ToString)) = False AndAlso IsDBNull(CurrentRow("AC" & i.ToString)) = False AndAlso IsDBNull(CurrentRow("PHONE" & i.ToString)) = False Then
                    Dim tmp As New PhoneNumberItem
                    tmp.PhoneID = i.ToString
                    tmp.PhoneType = CurrentRow("PDesc" & i.ToString)
                    If IsDBNull(CurrentRow("EXT" & i.ToString)) = False Then
                        tmp.Extension = CurrentRow("EXT" & i.ToString)
                    End If
                    ' For example, area code "555" with number "123-4567" becomes "5551234567",
                    ' which is ten digits long and so is kept.
                    tmp.PhoneNumber = Utilities.RemoveNonNumeric(CurrentRow("AC" & i.ToString) & CurrentRow("PHONE" & i.ToString))
                    ' ElseIf means a label that matches both mobile titles marks the number
                    ' primary only.
                    If tmp.PhoneType = Settings("BOT.MessageManager.sMobileTitle1") Then
                        tmp.IsPrimarySMS = True
                    ElseIf tmp.PhoneType = Settings("BOT.MessageManager.sMobileTitle2") Then
                        tmp.IsSecondarySMS = True
                    End If
                    ' Numbers that do not come to exactly ten digits after stripping are silently
                    ' left out.
                    If tmp.PhoneNumber.Length = 10 Then
                        r.Add(tmp)
                    End If
                End If
            Next
        End If
        Return r
    End Function
    Public Overrides Function GetCustomers(SearchText As String) As List(Of CustomerItem)
        Dim R As New List(Of CustomerItem)

        Dim Sql As String = String.Empty
        Sql &= " SELECT Customer.CUST_NO,  "
        Sql &= " 	Customer.FNAME, Customer.LNAME, "
        Sql &= " 	Customer.BNAME AS Company, Customer.Address, "
        Sql &= " 	Customer.City, Customer.State, Customer.Zip, "
        Sql &= " 	Customer.Email "
        Sql &= " FROM Customer "
        ' Matches a prefix of either "Last, First" or the business name. In SQL Server, a NULL
        ' first or last name makes the joined name NULL, so such customers can only match through
        ' BNAME.
        Sql &= " WHERE (Customer.LNAME + ', ' + Customer.FNAME) LIKE '{0}%' OR Customer.BNAME LIKE '{0}%' "
        ' The search text is passed through Utilities.Parameter before it is placed in the LIKE
        ' pattern; the trailing % makes this a starts-with match.
        Sql = String.Format(Sql, Utilities.Parameter(SearchText))
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(Sql)
        For Each CurrentRow As DataRow In DT.Rows
            Dim tempitem As New CustomerItem
            tempitem.CustomerID = CurrentRow("CUST_NO")
            If IsDBNull(CurrentRow("FNAME")) = False Then
                tempitem.FirstName = CurrentRow("FNAME")
            End If
            If IsDBNull(CurrentRow("LNAME")) = False Then
                tempitem.LastName = CurrentRow("LNAME")
            End If
            If IsDBNull(CurrentRow("Company")) = False Then
                ' Here too, a business name equal to "Last, First" is not stored as Company.
                If CurrentRow("Company").ToString.Trim = tempitem.LastName & ", " & tempitem.FirstName Then
                Else
                    tempitem.Company = CurrentRow("Company")
                End If
            End If

            If IsDBNull(CurrentRow("Address")) = False Then
                tempitem.Address = CurrentRow("Address")
            End If
            If IsDBNull(CurrentRow("City")) = False Then
                tempitem.City = CurrentRow("City")
            End If
            If IsDBNull(CurrentRow("State")) = False Then
                tempitem.State = CurrentRow("State")
            End If
            If IsDBNull(CurrentRow("Zip")) = False Then
                tempitem.Zip = CurrentRow("Zip")
            End If
            If IsDBNull(CurrentRow("Email")) = False Then
                tempitem.Email = CurrentRow("Email")
            End If

            R.Add(tempitem)
        Next

        Return R
    End Function
#End Region

#Region "Employee"
    ''' <summary>
    ''' Merges technicians (EmployeeType 1) and writers (EmployeeType 2) into one list sorted by
    ''' name. UNION ALL keeps a person who appears in both tables twice.
    ''' </summary>
    Public Overrides Function GetEmployees() As List(Of EmployeeItem)
        Dim r As New List(Of EmployeeItem)

        Dim Sql As String = String.Empty
        Sql = "

                SELECT row_GUID AS EmployeeID, TECH_NAME AS Employee, 1 AS EmployeeType
                FROM TECH
                WHERE Inactive = 0
                UNION ALL
                SELECT row_GUID AS EmployeeID, WRITER_NAM AS Employee, 2 AS EmployeeType
                FROM WRITER
                WHERE Inactive = 0
                ORDER BY Employee

          "
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(Sql)

        For Each Currentrow As DataRow In DT.Rows
            Dim CurrentEmployee As New EmployeeItem()
            ' The single stored name goes into both LastName and Name; no first name is set.
            CurrentEmployee.LastName = Utilities.CheckDbNull(Currentrow("Employee"), String.Empty)
            CurrentEmployee.Name = CurrentEmployee.LastName
            CurrentEmployee.EmployeeID = Utilities.CheckDbNull(Currentrow("EmployeeID").ToString, String.Empty)
            CurrentEmployee.EmployeeType = Utilities.CheckDbNull(Currentrow("EmployeeType"), 0)
            ' Rows with an empty name or an empty GUID text are skipped.
            If CurrentEmployee.Name <> String.Empty AndAlso CurrentEmployee.EmployeeID <> String.Empty Then
                r.Add(CurrentEmployee)
            End If
        Next

        Return r
    End Function


#End Region


#Region "Text Messaging"

    ''' <summary>
    ''' Returns the newest chat message not marked deleted. When there is none, it returns an empty
    ''' TeamChatItem, not Nothing.
    ''' </summary>
    Public Overrides Function GetTeamChatMostRecent() As TeamChatItem
        Dim ret As New TeamChatItem
        Dim Sql As String = String.Empty
        Sql = "

		         SELECT TOP 1 TeamChatID, SentFromUserID, SentToUserID, MessageText, DateTimeStamp, 
				        COALESCE(Employee.BNAME, TECH.TECH_NAME, WRITER.WRITER_NAM, '') AS SentFromUserName
		         FROM 
			        BOT_Mobile_TeamChat LEFT OUTER JOIN
			        Employee ON BOT_Mobile_TeamChat.SentFromUserID = Employee.EMPLOYEE_NO LEFT OUTER JOIN
			        Tech ON BOT_Mobile_TeamChat.SentFromUserID = CAST(Tech.row_GUID AS nvarchar(50)) LEFT OUTER JOIN
			        Writer ON BOT_Mobile_TeamChat.SentFromUserID = CAST(Writer.row_GUID AS nvarchar(50))
                 WHERE BOT_Mobile_TeamChat.IsDeleted = 0       
		         ORDER BY DateTimeStamp DESC
        "


        Dim DT As DataTable = _DatabaseConnection.FillDataTable(Sql)
        If DT.Rows.Count > 0 Then
            ret.TeamChatID = DT.Rows(0)("TeamChatID")
            If Utilities.CheckDbNull(DT.Rows(0)("SentFromUserID"), String.Empty).ToString <> String.Empty Then
                ' Only the sender gets a resolved name; the recipient is created from its ID
                ' alone.
                ret.SentFromUser = New EmployeeItem(DT.Rows(0)("SentFromUserID").ToString)
                ret.SentFromUser.Name = Utilities.CheckDbNull(DT.Rows(0)("SentFromUserName"), String.Empty)
            End If
            If Utilities.CheckDbNull(DT.Rows(0)("SentToUserID"), String.Empty).ToString <> String.Empty Then
                ret.SentToUser = New EmployeeItem(DT.Rows(0)("SentToUserID").ToString)
            End If
            ret.MessageText = Utilities.CheckDbNull(DT.Rows(0)("MessageText"), String.Empty)
            ' A missing timestamp is passed to CheckDbNull with DateTime.Now as the default.
            ret.DateTimeStamp = Utilities.CheckDbNull(DT.Rows(0)("DateTimeStamp"), DateTime.Now)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Returns the labels of the non-null slots from the first PhoneFields row, in slot order. List
    ''' positions do not match slot numbers when there are gaps; for example, if PHONE2 is null,
    ''' index 1 holds the PHONE3 label.
    ''' </summary>
    Public Overrides Function GetPhoneDescriptions() As List(Of String)
        Dim phones As New List(Of String)

        Dim Sql As String = "SELECT PHONE1, PHONE2, PHONE3, PHONE4, PHONE5, PHONE6 FROM PhoneFields "
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(Sql)
        If DT.Rows.Count > 0 Then
            Dim CurrentRow As DataRow = DT.Rows(0)
            For i As Integer = 1 To 6
                If IsDBNull(CurrentRow("PHONE" & i.ToString)) = False Then
                    phones.Add(CurrentRow("PHONE" & i.ToString))
                End If
            Next
        End If

        Return phones
    End Function

#End Region





#Region "Recommendation"
    ''' <summary>
    ''' Expects columns row_GUID, CHECK_DESC, DUE_DATE, CATAGORY, DESCRIPT, Cust and VEH. DUE_DATE
    ''' is cast with no DBNull check.
    ''' </summary>
    Private Function ParseRecommendationsDataTable(Results As DataTable) As List(Of RecommendationItem)
        Dim r As New List(Of RecommendationItem)
        For Each CurrentRow As DataRow In Results.Rows
            Dim temp As New RecommendationItem
            'first set the row id. if there are any problems with the data, we'll be able to locate the row with the error
            temp.RecommendationID = CurrentRow("row_GUID").ToString
            If IsDBNull(CurrentRow("CHECK_DESC")) = False Then temp.RecommendText = CurrentRow("CHECK_DESC")
            temp.RecommendDate = CurrentRow("DUE_DATE")
            If IsDBNull(CurrentRow("CATAGORY")) = False Then temp.CategoryID = CurrentRow("CATAGORY")
            If IsDBNull(CurrentRow("DESCRIPT")) = False Then temp.Category = CurrentRow("DESCRIPT")

            ' A non-blank customer number triggers a GetCustomer query for each row. If
            ' GetCustomer finds no unique match, Customer is left as Nothing.
            If IsDBNull(CurrentRow("Cust")) = False AndAlso String.IsNullOrWhiteSpace(CurrentRow("Cust")) = False Then
                Dim currentcust As CustomerItem = GetCustomer(New CustomerItem(CurrentRow("Cust")))
                temp.Customer = currentcust
            End If
            ' A non-blank vehicle number triggers a GetVehicle call for each row, built from that
            ' number.
            If IsDBNull(CurrentRow("VEH")) = False AndAlso String.IsNullOrWhiteSpace(CurrentRow("VEH")) = False Then
                Dim currentveh As VehicleItem = GetVehicle(New VehicleItem(CurrentRow("VEH")))
                temp.Vehicle = currentveh
            End If


            r.Add(temp)
        Next

        Return r
    End Function


#End Region

#End Region


End Class
