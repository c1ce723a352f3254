' Reads and updates a shop-management SQL database for the bot by building SQL text, running it
' through the shared _DatabaseConnection, and turning the result rows into appointment, customer,
' phone, employee, team-chat, category and recommendation items. Most readers follow the same
' path: build the query, fill a DataTable, then walk the rows and skip DBNull columns before
' assigning. GetCustomer is the common detail lookup: the phone search and the recommendation
' parser call it once for each ID they find. Phone data is spread over six numbered slots, where
' Customer's ACn, PHONEn and EXTn line up with the PhoneFields labels PHONEn, and the Settings
' mobile titles mark which labels count as SMS numbers.
Partial Public Class ShopManagementROWriterSQL
    Inherits ShopManagement


#Region "Bot"

    ''' <summary>
    ''' The UPDATE has no WHERE clause, so every row in BOT_DbVersion gets the new version number.
    ''' </summary>
    Public Overrides Sub UpdateBotDbVersion(Version As Integer)
        _DatabaseConnection.Execute("UPDATE  BOT_DbVersion SET VersionNumber = " & Version)
    End Sub

    ''' <summary>
    ''' TOP 1 with no ORDER BY reads whichever row the server returns first, which only gives a
    ''' fixed answer while the table holds a single row.
    ''' </summary>
    Public Overrides Function GetBotDbVersion() As Integer
        Return _DatabaseConnection.Scalar("SELECT TOP 1 VersionNumber FROM BOT_DbVersion")
    End Function

#End Region

#Region "TextMessageTemplates"

    ''' <summary>
    ''' Doubling each single quote keeps an apostrophe in the ID inside the SQL literal; every row
    ''' with this TemplateID is removed.
    ''' </summary>
    Public Overrides Sub DeleteTextMessageTemplate(TemplateID As String)
        Dim sSQL As String = "DELETE FROM BOT_Text_Template WHERE TemplateID = '" & Replace(TemplateID, "'", "''") & "'"
        Me._DatabaseConnection.Execute(sSQL)
    End Sub

#End Region

#Region "Appointments"

    ''' <summary>
    ''' Shared by both GetAppointments queries, so any column alias changed there must also change
    ''' here.
    ''' </summary>
    Private Function ParseAppointmentsDataTable(Results As DataTable) As List(Of AppointmentItem)
        'Takes a standard data table obtained by calling stored procedure and processes into
        'object values making sure to properly handle database nulls and also combines AppointmentDates
        'with the stored appointment time.

        Dim oResults As New List(Of AppointmentItem)
        For Each Row As DataRow In Results.Rows
            Dim oAppointment As New AppointmentItem

            ' AppointmentID comes from Appoints.ROWID and is kept as its string form.
            oAppointment.AppointmentID = Row("AppointmentID").ToString
            ' AppointmentDate is read without a null check, which relies on both queries filtering
            ' out rows whose Date IS NULL.
            oAppointment.AppointmentDate = Row("AppointmentDate")

            'ShopManagement table stores the A/P marker as the first character of the time, so you have to parse and rearrange
            'to get valid appointment time.
            ' A NULL or empty Time leaves the date as read.
            Dim sTime As String = Utilities.CheckDbNull(Row("Time"), String.Empty).ToString
            If String.IsNullOrWhiteSpace(sTime) = False Then
                ' Worked example: a Time of "P10:30" gives sH "P", then "10:30" once every "P" is
                ' removed, then "10:30 PM", and that is parsed together with the short date string
                ' in the current culture.
                Dim sH As String = sTime.Substring(0, 1)
                sTime = sTime.Replace(sH, String.Empty)
                sTime = sTime & String.Format(" {0}M", sH)
                oAppointment.AppointmentDate = DateTime.Parse(oAppointment.AppointmentDate.ToShortDateString & " " & sTime)
            End If

            ' Missing hours become 0 and a missing note becomes an empty string, so neither is
            ' left unset.
            oAppointment.Hours = Utilities.CheckDbNull(Row("ScheduledHours"), 0)
            oAppointment.Note = Utilities.CheckDbNull(Row("Note"), String.Empty)

            ' A Customer object is attached only when the appointment has a CUST_NO. Because the
            ' joins are LEFT OUTER, the name columns can still be DBNull when no matching Customer
            ' row exists.
            If Utilities.CheckDbNull(Row("CustomerID"), String.Empty) <> String.Empty Then
                Dim oCustomer As New CustomerItem
                oCustomer.CustomerID = Row("CustomerID")
                If IsDBNull(Row("FirstName")) = False Then
                    oCustomer.FirstName = Row("FirstName")
                End If
                If IsDBNull(Row("LastName")) = False Then
                    oCustomer.LastName = Row("LastName")
                End If
                If IsDBNull(Row("Company")) = False Then
                    ' When BNAME trims to exactly "LastName, FirstName" built from this row, it is
                    ' only the person's name, so Company stays unset.
                    If Row("Company").ToString.Trim <> (oCustomer.LastName & ", " & oCustomer.FirstName) Then
                        oCustomer.Company = Row("Company") 'Only has company if actually a company.
                    End If
                End If
                oAppointment.Customer = oCustomer
            End If

            If Utilities.CheckDbNull(Row("VehicleID"), String.Empty) <> String.Empty Then
                Dim oVehicle As New VehicleItem
                oVehicle.VehicleID = Row("VehicleID")
                ' The query already turns a NULL year into '', so Year is an empty string rather
                ' than unset when the vehicle has no year.
                oVehicle.Year = Utilities.CheckDbNull(Row("VehicleYear"), String.Empty)
                If IsDBNull(Row("VehicleMake")) = False Then
                    oVehicle.Make = Row("VehicleMake")
                End If
                If IsDBNull(Row("VehicleModel")) = False Then
                    oVehicle.Model = Row("VehicleModel")
                End If
                oAppointment.Vehicle = oVehicle
            End If

            oResults.Add(oAppointment)
        Next
        Return oResults
    End Function

    ''' <summary>
    ''' A start of 1 January 1970 works as a "from the beginning" bound, so this returns the
    ''' customer's appointments from that date onward.
    ''' </summary>
    Public Overrides Function GetAppointments(ByVal Customer As CustomerItem) As List(Of EvdaTo.AppointmentItem)
        Return GetAppointments(Customer, New DateTime(1970, 1, 1))
    End Function

    ''' <summary>
    ''' Results are ordered by Appoints.Date. A customer ID that matches nothing gives an empty
    ''' list.
    ''' </summary>
    Public Overrides Function GetAppointments(Customer As CustomerItem, StartDate As Date) As List(Of AppointmentItem)
        'Lists appointments for Customer from specified date

        Dim sSQL As String = String.Empty
        sSQL &= "          SELECT Appoints.ROWID AS AppointmentID, Appoints.CUST_NO AS CustomerID, "
        sSQL &= "          	Appoints.VEH_NO AS VehicleID,	"
        sSQL &= "          	Customer.BNAME AS Company, "
        sSQL &= "          	Customer.FNAME AS FirstName, Customer.LNAME AS LastName, "
        sSQL &= "          	COALESCE(RTRIM(LTRIM(VEHICLE.Year)), '') AS VehicleYear,"
        sSQL &= "          	Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel,"
        sSQL &= "          	Appoints.DESC_LINES AS [Note], Appoints.Date AS AppointmentDate, "
        sSQL &= "          	Appoints.HOURS AS ScheduledHours, Appoints.Time"
        sSQL &= "          FROM Appoints LEFT OUTER JOIN"
        sSQL &= " 				Customer ON Appoints.CUST_NO = Customer.CUST_NO LEFT OUTER JOIN"
        sSQL &= " 				Vehicle ON Appoints.VEH_NO = Vehicle.VEH_NO"
        ' Comparing Date with a bare 'yyyy-MM-dd' literal starts the range at midnight of
        ' StartDate, so its time of day has no effect.
        sSQL &= "          WHERE [Appoints].[Date] IS NOT NULL AND [Appoints].[Date] >= '{1}' AND Appoints.CUST_NO = '{0}'"
        sSQL &= "          ORDER BY Appoints.Date "

        ' {0} is the customer ID with quotes doubled and {1} is the date in invariant yyyy-MM-dd
        ' form, which matches the placeholder order in the WHERE clause above.
        sSQL = String.Format(sSQL, Replace(Customer.CustomerID, "'", "''"), StartDate.ToString("yyyy-MM-dd"))

        Dim oResults As DataTable = _DatabaseConnection.FillDataTable(sSQL)
        Return ParseAppointmentsDataTable(oResults)

    End Function

    ''' <summary>
    ''' Covers all customers, and unlike the customer overload its rows can have a NULL CUST_NO or
    ''' VEH_NO, which the parser then leaves without a Customer or Vehicle.
    ''' </summary>
    Public Overrides Function GetAppointments(StartDate As Date, EndDate As Date) As List(Of AppointmentItem)
        'Lists appointments in all dates specified range

        Dim sSQL As String = String.Empty
        sSQL &= "          SELECT Appoints.ROWID AS AppointmentID, Appoints.CUST_NO AS CustomerID, "
        sSQL &= "          	Appoints.VEH_NO AS VehicleID,	"
        sSQL &= "          	Customer.BNAME AS Company, "
        sSQL &= "          	Customer.FNAME AS FirstName, Customer.LNAME AS LastName, "
        sSQL &= "          	COALESCE(RTRIM(LTRIM(VEHICLE.Year)), '') AS VehicleYear,"
        sSQL &= "          	Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel,"
        sSQL &= "          	Appoints.DESC_LINES AS [Note], Appoints.Date AS AppointmentDate, "
        sSQL &= "          	Appoints.HOURS AS ScheduledHours, Appoints.Time"
        sSQL &= "          FROM Appoints LEFT OUTER JOIN"
        sSQL &= " 				Customer ON Appoints.CUST_NO = Customer.CUST_NO LEFT OUTER JOIN"
        sSQL &= " 				Vehicle ON Appoints.VEH_NO = Vehicle.VEH_NO"
        ' Only the date parts of StartDate and EndDate are used, so the range runs from the start
        ' of StartDate to 23:59:59 on EndDate.
        sSQL &= "          WHERE [Appoints].[Date] IS NOT NULL AND [Appoints].[Date] BETWEEN '{0} 00:00:00' AND '{1} 23:59:59'"
        sSQL &= "          ORDER BY Appoints.Date "

        ' The custom "yyyy-MM-dd" pattern gives the same text whatever the current culture is.
        sSQL = String.Format(sSQL, StartDate.ToString("yyyy-MM-dd"), EndDate.ToString("yyyy-MM-dd"))

        Dim oResults As DataTable = _DatabaseConnection.FillDataTable(sSQL)


        Return ParseAppointmentsDataTable(oResults)

    End Function

#End Region
#Region "Categories"

    ''' <summary>
    ''' Only active, non-hidden categories are returned, keyed by the Catagory code with the trimmed
    ''' description as the value, sorted by that trimmed description.
    ''' </summary>
    Public Overrides Function GetCategories() As List(Of KeyValuePair(Of String, String))
        Dim sSQL As String = "SELECT Catagory, LTRIM(RTRIM(DESCRIPT)) FROM Catagory WHERE Inactive = 0 AND Hidden = 0  ORDER BY LTRIM(RTRIM(DESCRIPT))"
        Return _DatabaseConnection.FillKeyValuePairList(sSQL)
    End Function

#End Region
#Region "Customers"

    ''' <summary>
    ''' Only the CustomerID of the argument is used. The result is Nothing unless exactly one
    ''' Customer row matches, so zero or duplicate CUST_NO rows both give Nothing.
    ''' </summary>
    Public Overrides Function GetCustomer(ByVal Customer As CustomerItem) As CustomerItem
        'Returns a fully populated customer object for the given customerid
        Dim oResult As CustomerItem = Nothing

        Dim sSQL As String = String.Empty
        sSQL &= " SELECT Customer.CUST_NO,  "
        sSQL &= " 	Customer.FNAME, Customer.LNAME, "
        sSQL &= " 	Customer.BNAME AS Company, Customer.Address, "
        sSQL &= " 	Customer.City, Customer.State, Customer.Zip, "
        sSQL &= " 	Customer.Email "
        sSQL &= " FROM Customer "
        sSQL &= " WHERE Customer.CUST_NO = '{0}' "
        sSQL = String.Format(sSQL, Replace(Customer.CustomerID, "'", "''"))

        Dim oResults As DataTable = _DatabaseConnection.FillDataTable(sSQL)

        ' Name fields are assigned before the Company test because that test compares BNAME with
        ' "LastName, FirstName".
        If oResults.Rows.Count = 1 Then
            Dim row As DataRow = oResults.Rows(0)
            oResult = New CustomerItem()

            oResult.CustomerID = row.Item("CUST_NO")
            If Not IsDBNull(row.Item("FNAME")) Then oResult.FirstName = row.Item("FNAME")
            If Not IsDBNull(row.Item("LNAME")) Then oResult.LastName = row.Item("LNAME")
            If Not IsDBNull(row.Item("Company")) Then
                ' Same rule as the appointment parser: a business name that only repeats the
                ' person's name is not stored as Company.
                If row.Item("Company").ToString.Trim <> oResult.LastName & ", " & oResult.FirstName Then
                    oResult.Company = row.Item("Company")
                End If
            End If
            If Not IsDBNull(row.Item("Address")) Then oResult.Address = row.Item("Address")
            If Not IsDBNull(row.Item("City")) Then oResult.City = row.Item("City")
            If Not IsDBNull(row.Item("State")) Then oResult.State = row.Item("State")
            If Not IsDBNull(row.Item("Zip")) Then oResult.Zip = row.Item("Zip")
            If Not IsDBNull(row.Item("Email")) Then oResult.Email = row.Item("Email")


        End If

        Return oResult

    End Function

    ''' <summary>
    ''' The digit-stripping below writes back into the caller's PhoneNumber object, so the caller
    ''' sees the cleaned number afterwards.
    ''' </summary>
    Public Overrides Function GetCustomersFromPhone(ByVal PhoneNumber As PhoneNumberItem, Optional ByVal LimitToFirstFound As Boolean = False) As List(Of CustomerItem)

        Dim oResults As New List(Of CustomerItem)

        'Clean up formatting for search
        PhoneNumber.PhoneNumber = Utilities.RemoveNonNumeric(PhoneNumber.PhoneNumber)

        ' Only 10-digit numbers are searched. For example, "(555) 123-4567" becomes "5551234567"
        ' and is searched, while a 7-digit or 11-digit number returns an empty list without
        ' querying.
        If PhoneNumber.PhoneNumber.Length = 10 Then
            Dim sSQL As String = String.Empty
            sSQL &= "SELECT  CUST_NO AS CustomerID "
            sSQL &= "FROM CUSTOMER "
            ' A customer matches when any of its six slots holds this area code and number. Each
            ' customer row is returned once, even when several of its slots match.
            sSQL &= "WHERE (AC1 = '{0}' AND PHONE1 = '{1}')  "
            sSQL &= "	OR (AC2 = '{0}' AND PHONE2 = '{1}') "
            sSQL &= "	OR (AC3 = '{0}' AND PHONE3 = '{1}') "
            sSQL &= "	OR (AC4 = '{0}' AND PHONE4 = '{1}') "
            sSQL &= "	OR (AC5 = '{0}' AND PHONE5 = '{1}') "
            sSQL &= "	OR (AC6 = '{0}' AND PHONE6 = '{1}') "
            sSQL = String.Format(sSQL, PhoneNumber.GetAreaCode, PhoneNumber.GetLast7(True))

            Dim dtSearchResult As DataTable = _DatabaseConnection.FillDataTable(sSQL)
            For Each oRow As DataRow In dtSearchResult.Rows
                ' Each match costs one more query through GetCustomer, and because GetCustomer can
                ' return Nothing, the list can hold Nothing entries.
                oResults.Add(GetCustomer(New CustomerItem(oRow("CustomerID"))))
                ' There is no ORDER BY, so which customer comes "first" depends on the row order
                ' the server returns.
                If LimitToFirstFound = True Then
                    Exit For
                End If
            Next
        End If

        Return oResults


    End Function

    ''' <summary>
    ''' Finds which of the six phone slots carry a label equal to either mobile title in Settings,
    ''' using only the first PhoneFields row. It returns slot numbers as strings, for example {"2",
    ''' "5"}.
    ''' </summary>
    Private Function PhoneDescToFieldNumber() As List(Of String)

        Dim sSQL As String = "select * from phonefields"
        Dim dtResults As DataTable = _DatabaseConnection.FillDataTable(sSQL)
        If dtResults.Rows.Count > 0 Then
            Dim oResult As New List(Of String)
            ' A slot whose label equals both titles is added twice, and slots come out in
            ' ascending order.
            For i = 1 To 6 Step 1
                If Settings("BOT.MessageManager.sMobileTitle1") = dtResults.Rows(0)("Phone" & i) Then
                    oResult.Add(i.ToString)
                End If
                If Settings("BOT.MessageManager.sMobileTitle2") = dtResults.Rows(0)("Phone" & i) Then
                    oResult.Add(i.ToString)
                End If
            Next
            Return oResult

        Else
            ' An empty PhoneFields table gives Nothing, whereas no matching label gives an empty
            ' list, so callers must handle both.
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Builds one PhoneNumberItem per usable slot, with PhoneID set to the slot number, so a
    ''' result's PhoneID still points back to its AC/PHONE/EXT columns.
    ''' </summary>
    Public Overrides Function GetCustomerPhones(ByVal Customer As CustomerItem) As List(Of PhoneNumberItem)
        'Returns a list of phone numbers associated with the specific customer

        Dim oResults As New List(Of PhoneNumberItem)

        Dim sSQL As String = String.Empty
        sSQL &= " SELECT Customer.AC1, Customer.PHONE1, Customer.EXT1, PhoneFields.PHONE1 AS PDesc1, "
        sSQL &= "        Customer.AC2, Customer.PHONE2, Customer.EXT2, PhoneFields.PHONE2 AS PDesc2, "
        sSQL &= "        Customer.AC3, Customer.PHONE3, Customer.EXT3, PhoneFields.PHONE3 AS PDesc3, "
        sSQL &= "        Customer.AC4, Customer.PHONE4, Customer.EXT4, PhoneFields.PHONE4 AS PDesc4, "
        sSQL &= "        Customer.AC5, Customer.PHONE5, Customer.EXT5, PhoneFields.PHONE5 AS PDesc5, "
        sSQL &= "        Customer.AC6, Customer.PHONE6, Customer.EXT6, PhoneFields.PHONE6 AS PDesc6 "
        ' The comma join pairs the customer row with every PhoneFields row. Only the first result
        ' row is read, so labels come from whichever PhoneFields row comes first.
        sSQL &= " FROM Customer, PhoneFields "
        sSQL &= " WHERE Customer.CUST_NO = '{0}' "
        sSQL = String.Format(sSQL, Replace(Customer.CustomerID, "'", "''"))

        Dim oResult As DataTable = _DatabaseConnection.FillDataTable(sSQL)

        If oResult.Rows.Count > 0 Then

            ' An unknown customer returns no rows and gives an empty list.
            Dim oRow As DataRow = oResult.Rows(0)
            For i = 1 To 6 Step 1

                ' A slot is used only when it has a label, an area code and a number. The
                ' extension is optional.
                If IsDBNull(oRow("PDesc" & i.ToString)) = False Then
                    If IsDBNull(oRow("AC" & i.ToString)) = False Then
                        If IsDBNull(oRow("PHONE" & i.ToString)) = False Then

                            Dim oPhoneNumber As New PhoneNumberItem

                            oPhoneNumber.PhoneID = i.ToString
                            oPhoneNumber.PhoneType = oRow("PDesc" & i.ToString)
                            If IsDBNull(oRow("EXT" & i.ToString)) = False Then
                                oPhoneNumber.Extension = oRow("EXT" & i.ToString)
                            End If
                            ' The extension is kept apart and does not count toward the 10-digit
                            ' length test below.
                            oPhoneNumber.PhoneNumber = Utilities.RemoveNonNumeric(oRow("AC" & i.ToString) & oRow("PHONE" & i.ToString))
                            ' ElseIf means that when both titles are the same text, a matching
                            ' phone is marked primary only and never secondary.
                            If oPhoneNumber.PhoneType = Settings("BOT.MessageManager.sMobileTitle1") Then
                                oPhoneNumber.IsPrimarySMS = True
                            ElseIf oPhoneNumber.PhoneType = Settings("BOT.MessageManager.sMobileTitle2") Then
                                oPhoneNumber.IsSecondarySMS = True
                            End If

                            ' Numbers that do not come to exactly 10 digits after cleanup are
                            ' dropped, even when they carry an SMS flag.
                            If oPhoneNumber.PhoneNumber.Length = 10 Then
                                oResults.Add(oPhoneNumber)
                            End If
                        End If
                    End If
                End If

            Next
        End If

        Return oResults

    End Function

    ''' <summary>
    ''' Does a prefix search on the "LastName, FirstName" form or on BNAME, so typing "Sm" finds
    ''' names starting with those letters. SearchText passes through Utilities.Parameter before it
    ''' goes into the quoted LIKE pattern.
    ''' </summary>
    Public Overrides Function GetCustomers(SearchText As String) As List(Of CustomerItem)
        Dim oResultsL As New List(Of CustomerItem)

        Dim sSQL As String = String.Empty
        sSQL &= " SELECT Customer.CUST_NO,  "
        sSQL &= " 	Customer.FNAME, Customer.LNAME, "
        sSQL &= " 	Customer.BNAME AS Company, Customer.Address, "
        sSQL &= " 	Customer.City, Customer.State, Customer.Zip, "
        sSQL &= " 	Customer.Email "
        sSQL &= " FROM Customer "
        ' Under SQL Server's default null concatenation, a NULL LNAME or FNAME makes the joined
        ' name NULL, so such rows can match only through BNAME.
        sSQL &= " WHERE (Customer.LNAME + ', ' + Customer.FNAME) LIKE '{0}%' OR Customer.BNAME LIKE '{0}%' "
        sSQL = String.Format(sSQL, Utilities.Parameter(SearchText))

        Dim oResults As DataTable = _DatabaseConnection.FillDataTable(sSQL)

        For Each row As DataRow In oResults.Rows
            Dim oCustomer As New CustomerItem()

            oCustomer.CustomerID = row.Item("CUST_NO")
            If Not IsDBNull(row.Item("FNAME")) Then oCustomer.FirstName = row.Item("FNAME")
            If Not IsDBNull(row.Item("LNAME")) Then oCustomer.LastName = row.Item("LNAME")
            If Not IsDBNull(row.Item("Company")) Then
                If row.Item("Company").ToString.Trim <> oCustomer.LastName & ", " & oCustomer.FirstName Then
                    oCustomer.Company = row.Item("Company")
                End If
            End If
            If Not IsDBNull(row.Item("Address")) Then oCustomer.Address = row.Item("Address")
            If Not IsDBNull(row.Item("City")) Then oCustomer.City = row.Item("City")
            If Not IsDBNull(row.Item("State")) Then oCustomer.State = row.Item("State")
            If Not IsDBNull(row.Item("Zip")) Then oCustomer.Zip = row.Item("Zip")
            If Not IsDBNull(row.Item("Email")) Then oCustomer.Email = row.Item("Email")
            oResultsL.Add(oCustomer)
        Next

        Return oResultsL

    End Function

#End Region
#Region "Employees"

    ''' <summary>
    ''' Technicians (EmployeeType 1) and writers (EmployeeType 2) come back in one list sorted by
    ''' name. UNION ALL keeps a person who appears in both tables twice, with different IDs and
    ''' types.
    ''' </summary>
    Public Overrides Function GetEmployees() As List(Of EmployeeItem)
        Dim oResultL As New List(Of EmployeeItem)

        Dim sSQL As String = String.Empty

        ' The ORDER BY at the end sorts the whole union, not just the WRITER part.
        sSQL = "

                SELECT row_GUID AS EmployeeID, TECH_NAME AS Employee, 1 AS EmployeeType
                FROM TECH
                WHERE Inactive = 0
                UNION ALL
                SELECT row_GUID AS EmployeeID, WRITER_NAM AS Employee, 2 AS EmployeeType
                FROM WRITER
                WHERE Inactive = 0
                ORDER BY Employee

          "

        Dim oResults As DataTable = _DatabaseConnection.FillDataTable(sSQL)
        For Each row As DataRow In oResults.Rows
            Dim oEmployee As New EmployeeItem


            ' Each source table has a single name column, so the same text goes into both LastName
            ' and Name.
            oEmployee.LastName = Utilities.CheckDbNull(row("Employee"), String.Empty)
            oEmployee.Name = oEmployee.LastName

            ' ToString runs before the null check, so a NULL row_GUID becomes an empty string here
            ' and is then filtered out below.
            oEmployee.EmployeeID = Utilities.CheckDbNull(row("EmployeeID").ToString, String.Empty)
            oEmployee.EmployeeType = Utilities.CheckDbNull(row("EmployeeType"), 0)

            ' Rows with no name or no ID are skipped rather than returned half-filled.
            If oEmployee.Name <> String.Empty AndAlso oEmployee.EmployeeID <> String.Empty Then
                oResultL.Add(oEmployee)
            End If

        Next

        Return oResultL

    End Function

#End Region
#Region "TeamChat"

    ''' <summary>
    ''' Returns a new, empty TeamChatItem rather than Nothing when no non-deleted message exists, so
    ''' callers should check TeamChatID.
    ''' </summary>
    Public Overrides Function GetTeamChatMostRecent() As TeamChatItem
        Dim oResult As New TeamChatItem
        Dim sSQL As String = String.Empty

        ' SentFromUserID is text that can hold an Employee number or a Tech or Writer row_GUID,
        ' which is why the GUIDs are cast to nvarchar. COALESCE takes the first name found in the
        ' order Employee, Tech, Writer, and falls back to ''.
        sSQL = "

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


        Dim oResults As DataTable = _DatabaseConnection.FillDataTable(sSQL)

        ' Only SentFromUser gets a name. SentToUser gets just its ID, since the query joins no
        ' tables for the recipient.
        If oResults.Rows.Count > 0 Then
            oResult.TeamChatID = oResults.Rows(0)("TeamChatID")
            If Utilities.CheckDbNull(oResults.Rows(0)("SentFromUserID"), String.Empty).ToString <> String.Empty Then
                'Sent From Info
                oResult.SentFromUser = New EmployeeItem(oResults.Rows(0)("SentFromUserID").ToString)
                oResult.SentFromUser.Name = Utilities.CheckDbNull(oResults.Rows(0)("SentFromUserName"), String.Empty)
            End If
            If Utilities.CheckDbNull(oResults.Rows(0)("SentToUserID"), String.Empty).ToString <> String.Empty Then
                'Sent To User Info
                oResult.SentToUser = New EmployeeItem(oResults.Rows(0)("SentToUserID").ToString)
            End If
            oResult.MessageText = Utilities.CheckDbNull(oResults.Rows(0)("MessageText"), String.Empty)
            ' A missing timestamp becomes the current local time, so the item can look newer than
            ' the stored message.
            oResult.DateTimeStamp = Utilities.CheckDbNull(oResults.Rows(0)("DateTimeStamp"), DateTime.Now)

        End If

        Return oResult
    End Function

#End Region
#Region "General"

    ''' <summary>
    ''' Labels come back in slot order with NULL slots left out, so list positions do not always
    ''' match slot numbers. For example, with PHONE2 NULL, index 1 holds PHONE3's label.
    ''' </summary>
    Public Overrides Function GetPhoneDescriptions() As List(Of String)

        Dim sSQL As String = "SELECT PHONE1, PHONE2, PHONE3, PHONE4, PHONE5, PHONE6 FROM PhoneFields "
        Dim oResults As DataTable = _DatabaseConnection.FillDataTable(sSQL)

        Dim oPhoneD As New List(Of String)

        If oResults.Rows.Count > 0 Then
            Dim oRow As DataRow = oResults.Rows(0)
            For i = 1 To 6 Step 1

                ' An empty PhoneFields table leaves the list empty rather than returning Nothing.
                If IsDBNull(oRow("PHONE" & i.ToString)) = False Then
                    oPhoneD.Add(oRow("PHONE" & i.ToString))
                End If
            Next

        End If

        Return oPhoneD

    End Function

#End Region
#Region "!PRIVATE FUNCTIONS!"

    ''' <summary>
    ''' Turns recommendation rows into RecommendationItems, running one more customer query and one
    ''' more vehicle query for each row that names them. The input table must supply row_GUID,
    ''' CHECK_DESC, DUE_DATE, CATAGORY, DESCRIPT, Cust and VEH.
    ''' </summary>
    Private Function ParseRecommendationsDataTable(ByVal Results As DataTable) As List(Of RecommendationItem)
        'Takes a standard data table obtained by calling stored procedure and processes into
        'object values making sure to properly handle database nulls.

        Dim oResults As New List(Of RecommendationItem)
        For Each Row As DataRow In Results.Rows
            Dim oRecommendation As New RecommendationItem

            oRecommendation.RecommendationID = Row("row_GUID").ToString
            If IsDBNull(Row("CHECK_DESC")) = False Then
                oRecommendation.RecommendText = Row("CHECK_DESC")
            End If

            ' DUE_DATE is assigned without a DBNull check, so the rows given in must always carry
            ' a due date.
            oRecommendation.RecommendDate = Row("DUE_DATE")

            If IsDBNull(Row("CATAGORY")) = False Then
                oRecommendation.CategoryID = Row("CATAGORY")
            End If
            If IsDBNull(Row("DESCRIPT")) = False Then
                oRecommendation.Category = Row("DESCRIPT")
            End If

            ' Blank or whitespace-only Cust values are treated like NULL, and the customer is left
            ' unset instead of being looked up. Because GetCustomer can return Nothing, Customer
            ' can still end up Nothing after the lookup.
            If IsDBNull(Row("Cust")) = False AndAlso String.IsNullOrWhiteSpace(Row("Cust")) = False Then
                Dim Customer As CustomerItem = Me.GetCustomer(New CustomerItem(Row("Cust")))
                oRecommendation.Customer = Customer
            End If
            If IsDBNull(Row("VEH")) = False AndAlso String.IsNullOrWhiteSpace(Row("VEH")) = False Then
                Dim Vehicle As VehicleItem = Me.GetVehicle(New VehicleItem(Row("VEH")))
                oRecommendation.Vehicle = Vehicle
            End If

            oResults.Add(oRecommendation)
        Next

        Return oResults
    End Function


#End Region

End Class
