' Serves the shared ShopManagement contract from one shop database reached through the inherited
' _DatabaseConnection, building Access-style SQL text (#date# literals, IIF, autoincrement, memo).
' CheckDatabaseTables must run before the rest, because it creates the BOT_ tables that the
' text-message, template, setting, black-out, print and sticker methods use, and it applies
' numbered schema upgrades. Read methods turn query rows into item objects, several through shared
' Parse…DataTable helpers. Free-text inserts use positional ODBC parameters, while other
' statements splice in values passed through SqlNumber or Utilities.Parameter. Two methods read
' values out of another program's open window, and InsertAppointment takes its next ID from a
' counter file through LastUsedHelper.
Imports System.Data.Common
Imports System.Data.Odbc

Class ShopManagementMitchell59
    Inherits ShopManagement

    ''' <summary>
    ''' Creates each missing BOT_ table and seeds some of them, then brings the schema up to the
    ''' newest BOT_DbVersion step. Seeding runs only in the branch that creates the table, so a
    ''' table that already exists is never seeded again. The version table is created with version 1
    ''' before the upgrade block reads it, so a new database goes through every upgrade step in the
    ''' same call.
    ''' </summary>
    Public Overrides Sub CheckDatabaseTables()
        ' The list is read once, so each check below sees the tables as they were on entry.
        ' List.Contains compares strings case-sensitively, so each name literal must match the
        ' case that GetTables returns, or that CREATE TABLE would be attempted again.
        Dim Tables As List(Of String) = _DatabaseConnection.GetTables(False)

        If Not Tables.Contains("SharedSettings") Then
            ' Backs GetSettings and InsertOrUpdateSetting. Both key and value are limited to 255
            ' characters of text, and those two methods never write the timestamp column.
            _DatabaseConnection.Execute("CREATE TABLE SharedSettings([Key] text(255), [Value] text(255), [timestamp] datetime)")
        End If
        If Not Tables.Contains("BOT_Text_Transaction") Then
            Dim SQL As String = String.Empty


            ' TextMessage is a memo column, but InsertTextMessageTransaction stores at most 160
            ' characters per row, so a long message is kept as several rows that share the same
            ' TimeSent, MsgGuid and CustName.
            SQL &= " create table BOT_Text_Transaction ("
            SQL &= " PhoneNum text(20), "
            SQL &= " TextMessage memo, "
            SQL &= " TimeSent datetime, "
            SQL &= " Direction text(20), "
            SQL &= " CustID number,"
            SQL &= " 	MsgGuid text (255) ,"
            SQL &= " 	CustName text (255) "
            SQL &= " )"
            _DatabaseConnection.Execute(SQL)

            ' The seed row goes through InsertTextMessageTransaction, the same path as real
            ' messages, so the table must already exist at this point; that is why it sits after
            ' the Execute call.
            InsertTextMessageTransaction(New TextMessageItem("5555550100", "[RalroVex] Welcome to Message Manage Pro!", Date.Now, Nothing, TextMessageItem.MessageDirection.Inbound, String.Empty, String.Empty))

        End If


        ' Written by InsertTeamChat, which fills only the sender, receiver, text and timestamp.
        ' ImageUnique and IsDeleted are left Null by that insert.
        If Not Tables.Contains("BOT_Mobile_TeamChat") Then
            Dim SQL As String = String.Empty
            SQL &= "  CREATE TABLE  BOT_Mobile_TeamChat("
            SQL &= " 	TeamChatID autoincrement,"
            SQL &= " 	SentFromUserID number,"
            SQL &= " 	SentToUserID number,"
            SQL &= " 	MessageText memo,"
            SQL &= " 	ImageUnique guid,"
            SQL &= " 	DateTimeStamp datetime,"
            SQL &= " 	IsDeleted bit"
            SQL &= " )"
            _DatabaseConnection.Execute(SQL)
        End If

        If Not Tables.Contains("BOT_Text_Template") Then
            Dim SQL As String = String.Empty
            SQL &= " CREATE TABLE BOT_Text_Template ("
            SQL &= " TemplateID AutoIncrement, "
            SQL &= " TemplateName text(255), "
            SQL &= " TemplateMessage text(255), "
            SQL &= " TemplateShow int"
            SQL &= " )"
            _DatabaseConnection.Execute(SQL)

            ' The default templates are added only here, right after the table is created, so
            ' templates that users have deleted do not come back on the next start.
            CreateTextMessageTemplateDefaults()

        End If


        If Not Tables.Contains("BOT_LSP_BlackOut") Then
            _DatabaseConnection.Execute("CREATE TABLE BOT_LSP_BlackOut(BlackOutID AutoIncrement, BlackOutDate date)")
            ' Dates go in as yyyy-MM-dd text, date part only. DeleteBlackOutDate matches the same
            ' day.
            For Each D As DateTime In Utilities.HolidayList()
                _DatabaseConnection.Execute(String.Format(" INSERT INTO BOT_LSP_BlackOut (BlackOutDate) VALUES ('{0}')", D.ToString("yyyy-MM-dd")))
            Next
        End If

        ' Rows are written by InsertCloudPrint and read back by GetCloudPrint, which filters on
        ' DateTimeStamp and on ComputerName compared in upper case.
        If Not Tables.Contains("BOT_LSP_AutoPrint") Then
            Dim SQL As String = " CREATE TABLE BOT_LSP_AutoPrint ("
            SQL &= " AutoPrintID autoincrement,"
            SQL &= " PrintType int,"
            SQL &= " VehicleID int,"
            SQL &= " CurrentMiles int,"
            SQL &= " SelectedInterval int,"
            SQL &= " ComputerName text(50),"
            SQL &= " DateTimeStamp datetime, "
            SQL &= " StickerData memo "
            SQL &= " )"
            _DatabaseConnection.Execute(SQL)
        End If


        If Not Tables.Contains("BOT_CallerID_Log") Then
            Dim SQL As String = " CREATE TABLE BOT_CallerID_Log ("
            SQL &= " LogID autoincrement,"
            SQL &= " CallDate datetime,"
            SQL &= " CallName text(150),"
            SQL &= " PhoneNum text(50),"
            SQL &= " CustID number,"
            SQL &= " CallType text(10),"
            SQL &= " CallDuration int,"
            SQL &= " Rings int,"
            SQL &= " LineNumber int"
            SQL &= " )"
            _DatabaseConnection.Execute(SQL)
        End If

        ' VehicleID is a text column here, which is why GetLubeStickerSelection quotes the ID in
        ' its WHERE clause. OilType is missing from this CREATE because the version 1 upgrade
        ' below adds it, so new and old databases end up with the same columns.
        If Not Tables.Contains("BOT_LSP_Selection") Then
            _DatabaseConnection.Execute("CREATE TABLE BOT_LSP_Selection(SelectionID autoincrement, VehicleID text(50), AddOdom number, AddDays number, DatePerformed datetime, OilViscosity text(50))")
        End If

        If Not Tables.Contains("BOT_Report_Coupons") Then
            _DatabaseConnection.Execute("CREATE TABLE BOT_Report_Coupons (CouponID  AutoIncrement, CategoryID int, CouponTitle text(255), CouponDescription text(255), CouponDisclaimer text(255))")
        End If

        ' The version table starts at 1, the number that the first upgrade step below tests for.
        If Not Tables.Contains("BOT_DbVersion") Then
            _DatabaseConnection.Execute("CREATE TABLE  BOT_DbVersion (VersionNumber int )")
            _DatabaseConnection.Execute("INSERT INTO  BOT_DbVersion (VersionNumber) VALUES (1)")
        End If

        ' Each upgrade step tests for one exact version, applies its change, then bumps and saves
        ' the number, so every step runs once per database. On a new database: row inserted as 1,
        ' ALTER adds OilType, version saved as 2, and the next start skips the step. A later step
        ' must follow as its own If iDbVersion = 2 block after this one so that both apply in
        ' order on one call.
        Dim iDbVersion As Integer = GetBotDbVersion()

        If iDbVersion = 1 Then
            _DatabaseConnection.Execute("ALTER TABLE BOT_LSP_SELECTION Add COLUMN OilType text(255) ")
            iDbVersion += 1
            UpdateBotDbVersion(iDbVersion)
        End If


    End Sub

    Public Overrides Sub UpdateBotDbVersion(Version As Integer)
        ' No WHERE clause: every row gets the new number. CheckDatabaseTables inserts only one
        ' row, so the table is treated as a single value.
        _DatabaseConnection.Execute("UPDATE  BOT_DbVersion SET VersionNumber = " & Version)
    End Sub

    Public Overrides Function GetBotDbVersion() As Integer
        ' The Scalar result is converted to Integer implicitly; GetBotDbVersion relies on the
        ' single row that CheckDatabaseTables keeps.
        Return _DatabaseConnection.Scalar("SELECT TOP 1 VersionNumber FROM BOT_DbVersion")
    End Function

    Public Overrides Sub DeleteTextMessageTemplate(TemplateID As String)
        ' SqlNumber throws ArgumentException before any SQL runs when the ID is not numeric, so a
        ' bad ID never reaches the database.
        Dim SQL As String = "DELETE FROM BOT_Text_Template WHERE TemplateID = " & SqlNumber(TemplateID)
        _DatabaseConnection.Execute(SQL)
    End Sub

    ''' <summary>
    ''' Turns an ID into number text for splicing into SQL. It parses with NumberStyles.Any under
    ''' the invariant culture and writes the number back out, so the output holds only digits, an
    ''' optional minus sign and a period. Examples: "1,234" becomes "1234", "(5)" becomes "-5" and
    ''' "1e3" becomes "1000"; Nothing or "abc" throws ArgumentException.
    ''' </summary>
    Private Function SqlNumber(Value As Object) As String
        Dim Number As Decimal
        If Value Is Nothing OrElse Not Decimal.TryParse(Value.ToString(), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, Number) Then
            Throw New ArgumentException("Expected a numeric identifier.")
        End If
        Return Number.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Maps rows from the two GetAppointments queries, which alias their columns to the names read
    ''' here. A Customer object is always attached, while Vehicle is attached only when the LEFT
    ''' JOIN to Status found a numeric vehicle ID, so Appointment.Vehicle otherwise keeps its
    ''' default.
    ''' </summary>
    Private Function ParseAppointmentsDataTable(Results As DataTable) As List(Of AppointmentItem)
        Dim FinalResults As New List(Of AppointmentItem)()
        For Each R As DataRow In Results.Rows
            Dim Appointment As New AppointmentItem()
            Appointment.AppointmentID = R("AppointmentID")
            Appointment.AppointmentDate = R("AppointmentDate")
            ' DBNull.ToString gives an empty string, and IsNumeric of that is False, so a missing
            ' estimate yields 0 hours rather than an exception.
            Appointment.Hours = If(Not IsNumeric(Utilities.CheckDbNull(R("estlaborhours").ToString(), String.Empty)), 0, R("estlaborhours"))
            Appointment.Note = Utilities.CheckDbNull(R("notes"), String.Empty)
            Appointment.Category = Utilities.CheckDbNull(R("category"), String.Empty)

            Dim Customer As New CustomerItem()
            ' Without a numeric customer ID the free-text Schedule.CustName is kept in Company, so
            ' callers can still show a name.
            If IsNumeric(Utilities.CheckDbNull(R("CustomerID"), String.Empty)) Then

                Customer.CustomerID = R("CustomerID")
                Customer.Company = Utilities.CheckDbNull(R("Company"), String.Empty)
                Customer.FirstName = Utilities.CheckDbNull(R("FirstName"), String.Empty)
                Customer.LastName = Utilities.CheckDbNull(R("LastName"), String.Empty)
            Else
                Customer.Company = Utilities.CheckDbNull(R("CustName"), String.Empty)
            End If

            Appointment.Customer = Customer

            If IsNumeric(Utilities.CheckDbNull(R("VehicleID"), String.Empty)) Then
                Dim Vehicle As New VehicleItem()
                Vehicle.VehicleID = R("VehicleID")
                Vehicle.Year = Utilities.CheckDbNull(R("VehicleYear"), String.Empty)
                Vehicle.Make = Utilities.CheckDbNull(R("VehicleMake"), String.Empty)
                Vehicle.Model = Utilities.CheckDbNull(R("VehicleModel"), String.Empty)
                Appointment.Vehicle = Vehicle
            End If

            FinalResults.Add(Appointment)
        Next

        Return FinalResults
    End Function

    Public Overrides Function GetAppointments(Customer As CustomerItem) As List(Of AppointmentItem)
        ' Passes a fixed early start date, so this overload returns the customer's appointments
        ' across all stored dates.
        Return GetAppointments(Customer, New DateTime(1970, 1, 1))
    End Function

    Public Overrides Function GetAppointments(Customer As CustomerItem, StartDate As Date) As List(Of AppointmentItem)
        Dim SQL As String = String.Empty
        SQL &= " SELECT Schedule.keyUnique AS AppointmentID, Schedule.sched AS AppointmentDate, Schedule.estlaborhours, Schedule.notes, Schedule.category, Customers.cust_ID AS CustomerID, Schedule.CustName, Customers.firstname, Customers.lastname, Customers.Company, Status.Vehicle_ID AS VehicleID, Vehicle.Year AS VehicleYear, Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel"
        SQL &= " FROM Customers INNER JOIN ((Schedule LEFT JOIN Status ON Schedule.lineno = Status.lineno) LEFT JOIN Vehicle ON Status.vehicle_ID = Vehicle.Vehicle_ID) ON Customers.cust_ID = Schedule.nCustNo"
        ' The comparison is a strict >, and StartDate is formatted without its time, so the bound
        ' is midnight of that day and an appointment set exactly at 00:00 on it is left out.
        SQL &= " WHERE Customers.cust_ID = {0} AND Schedule.sched > {1} "
        SQL &= " ORDER BY Schedule.sched;"
        ' The customer ID goes through SqlNumber (a non-numeric ID throws), and the date is
        ' wrapped in # in month/day/year order, the form an Access date literal takes.
        SQL = String.Format(SQL, SqlNumber(Customer.CustomerID), "#" & StartDate.ToString("MM/dd/yyyy") & "# ")

        Return ParseAppointmentsDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

    Public Overrides Function GetAppointments(StartDate As Date, EndDate As Date) As List(Of AppointmentItem)
        Dim SQL As String = String.Empty
        SQL &= " SELECT Schedule.keyUnique AS AppointmentID, Schedule.sched AS AppointmentDate, Schedule.estlaborhours, Schedule.notes, Schedule.category, Customers.cust_ID AS CustomerID, Schedule.CustName, Customers.firstname, Customers.lastname, Customers.Company, Status.Vehicle_ID AS VehicleID, Vehicle.Year AS VehicleYear, Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel"
        SQL &= " FROM Customers INNER JOIN ((Schedule LEFT JOIN Status ON Schedule.lineno = Status.lineno) LEFT JOIN Vehicle ON Status.vehicle_ID = Vehicle.Vehicle_ID) ON Customers.cust_ID = Schedule.nCustNo"
        ' Between includes both ends. With the times appended below, the range runs from 00:00:00
        ' on StartDate to 23:59:59 on EndDate, so both whole days are covered.
        SQL &= " WHERE (((Schedule.sched) Between #{0}# AND #{1}#))"
        SQL &= " ORDER BY Schedule.sched;"
        SQL = String.Format(SQL, StartDate.ToString("MM/dd/yyyy") & " 00:00:00", EndDate.ToString("MM/dd/yyyy") & " 23:59:59")

        Return ParseAppointmentsDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

    Public Overrides Function GetCategories() As List(Of KeyValuePair(Of String, String))
        ' Category rows with a negative code are left out of the list.
        Return _DatabaseConnection.FillKeyValuePairList("select [code] as categoryid, [description] from category WHERE [code] >= 0 ")
    End Function

    ''' <summary>
    ''' Returns Nothing when the ID is not numeric or when the query does not return exactly one
    ''' row; otherwise every text field has Null replaced by an empty string.
    ''' </summary>
    Public Overrides Function GetCustomer(Customer As CustomerItem) As CustomerItem
        Dim Result As CustomerItem = Nothing

        If IsNumeric(Customer.CustomerID) Then
            Dim SQL As String
            SQL = String.Empty
            SQL &= " SELECT Customers.cust_ID, Customers.company, Customers.firstname, Customers.lastname, "
            SQL &= "             Customers.address, Customers.city, Customers.state, Customers.zip, "
            SQL &= "             Customers.EmailAddress"
            SQL &= " FROM Customers"
            SQL &= " WHERE Customers.cust_ID = {0}"
            SQL = String.Format(SQL, Customer.CustomerID)

            Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
            If Results.Rows.Count = 1 Then
                Dim R As DataRow = Results.Rows(0)
                Result = New CustomerItem()
                Result.CustomerID = Customer.CustomerID

                Result.CustomerID = R("cust_ID")
                Result.Company = Utilities.CheckDbNull(R("company"), String.Empty)
                Result.FirstName = Utilities.CheckDbNull(R("firstname"), String.Empty)
                Result.LastName = Utilities.CheckDbNull(R("lastname"), String.Empty)
                Result.Address = Utilities.CheckDbNull(R("address"), String.Empty)
                Result.City = Utilities.CheckDbNull(R("city"), String.Empty)
                Result.State = Utilities.CheckDbNull(R("state"), String.Empty)
                Result.Zip = Utilities.CheckDbNull(R("zip"), String.Empty)
                Result.Email = Utilities.CheckDbNull(R("EmailAddress"), String.Empty)
            End If

        End If

        Return Result
    End Function


    ''' <summary>
    ''' The caller's PhoneNumber is changed in place to digits only. Only a 10-digit result is
    ''' searched, so "(555) 555-0100" becomes "5555550100" and is looked up as "555-555-0100", while
    ''' an 11-digit number with a leading 1 yields an empty list. Each matching ID is loaded through
    ''' GetCustomer, and the list holds whatever that returns.
    ''' </summary>
    Public Overrides Function GetCustomersFromPhone(PhoneNumber As PhoneNumberItem, LimitToFirstFound As Boolean) As List(Of CustomerItem)
        Dim Results As New List(Of CustomerItem)()

        PhoneNumber.PhoneNumber = Utilities.RemoveNonNumeric(PhoneNumber.PhoneNumber)

        If PhoneNumber.PhoneNumber.Length = 10 Then

            ' Puts the dashes back in at positions 3 and 6, because the query matches Phone_No
            ' against the dashed 3-3-4 form.
            Dim Phone As String = PhoneNumber.PhoneNumber.Substring(0, 3) & "-" & PhoneNumber.PhoneNumber.Substring(3, 3) & "-" & PhoneNumber.PhoneNumber.Substring(6, 4)
            Dim SQL As String
            SQL = String.Empty
            SQL &= " SELECT  Customers.cust_id as CustID "
            SQL &= "  FROM PhoneNum INNER JOIN Customers ON PhoneNum.Cust_ID = Customers.cust_ID "
            SQL &= "  WHERE [PhoneNum].[Phone_No] = '{0}' "
            SQL = String.Format(SQL, Extensions.toParam(Phone))

            Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
            For Each R As DataRow In DT.Rows
                Dim C As CustomerItem = GetCustomer(New CustomerItem(R("CustID")))
                Results.Add(C)
                ' With LimitToFirstFound the loop stops after the first row, so the list has at
                ' most one entry; the query has no ORDER BY, so which row comes first is up to the
                ' database.
                If LimitToFirstFound Then
                    Exit For
                End If
            Next
        End If

        Return Results
    End Function


    ''' <summary>
    ''' Lists the customer's phone numbers with their type labels, reduced to digits. A non-numeric
    ''' customer ID throws through SqlNumber before the query runs.
    ''' </summary>
    Public Overrides Function GetCustomerPhones(Customer As CustomerItem) As List(Of PhoneNumberItem)
        Dim Results As New List(Of PhoneNumberItem)
        Dim SQL As String
        SQL = String.Empty
        SQL &= " SELECT PhoneNum.Cust_ID, PhoneNum.Phone_No, PhoneNum.Ext, PhoneDesc.Description"
        SQL &= " FROM PhoneNum, PhoneDesc"
        ' PhoneDescPointer counts from zero while PhoneDesc.Counter counts from one, hence the -
        ' 1: pointer 0 matches Counter 1. The comma join with this condition works as an inner
        ' join, so a phone whose pointer has no description row is dropped.
        SQL &= " WHERE PhoneNum.PhoneDescPointer =  PhoneDesc.Counter - 1 AND PhoneNum.Cust_ID = {0}"
        SQL = String.Format(SQL, SqlNumber(Customer.CustomerID))
        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each R As DataRow In Data.Rows
            Dim Item As New PhoneNumberItem()
            Item.PhoneID = R("Cust_ID")
            Item.PhoneType = Utilities.CheckDbNull(R("Description"), String.Empty)
            Item.Extension = Utilities.CheckDbNull(R("Ext"), String.Empty)
            Item.PhoneNumber = Utilities.CheckDbNull(R("Phone_No"), String.Empty)
            Item.PhoneNumber = Utilities.RemoveNonNumeric(Item.PhoneNumber)

            ' The SMS flags come from comparing the type label with two settings. If both settings
            ' hold the same text, only IsPrimarySMS is set, because the ElseIf is then skipped.
            If Item.PhoneType = Settings("BOT.MessageManager.sMobileTitle1") Then
                Item.IsPrimarySMS = True
            ElseIf Item.PhoneType = Settings("BOT.MessageManager.sMobileTitle2") Then
                Item.IsSecondarySMS = True
            End If

            ' A number with no digits left after stripping is an empty string, which IsNumeric
            ' rejects, so blank phone entries never reach the result.
            If IsNumeric(Item.PhoneNumber) Then
                Results.Add(Item)
            End If

        Next
        Return Results
    End Function

    ''' <summary>
    ''' Prefix search over "Last, First" and over Company: "Smi" finds "Smith, Ann" and a company
    ''' beginning with "Smi". In Access SQL, + gives Null when either side is Null, so a customer
    ''' with no first name can be found only through Company.
    ''' </summary>
    Public Overrides Function GetCustomers(SearchText As String) As List(Of CustomerItem)
        Dim Results As New List(Of CustomerItem)
        Dim SQL As String
        SQL = String.Empty
        SQL &= " SELECT Customers.cust_ID, Customers.company, Customers.firstname, Customers.lastname, "
        SQL &= "             Customers.address, Customers.city, Customers.state, Customers.zip, "
        SQL &= "             Customers.EmailAddress "
        SQL &= " FROM Customers "
        SQL &= " WHERE (Customers.lastname + ', ' + Customers.firstname) LIKE '{0}%' OR Customers.Company LIKE '{0}%' "
        SQL = String.Format(SQL, Utilities.Parameter(SearchText))
        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each R As DataRow In Data.Rows
            Dim C As New CustomerItem()
            C.CustomerID = R("cust_ID")
            C.Company = Utilities.CheckDbNull(R("company"), String.Empty)
            C.FirstName = Utilities.CheckDbNull(R("firstname"), String.Empty)
            C.LastName = Utilities.CheckDbNull(R("lastname"), String.Empty)
            C.Address = Utilities.CheckDbNull(R("address"), String.Empty)
            C.City = Utilities.CheckDbNull(R("city"), String.Empty)
            C.State = Utilities.CheckDbNull(R("state"), String.Empty)
            C.Zip = Utilities.CheckDbNull(R("zip"), String.Empty)
            C.Email = Utilities.CheckDbNull(R("EmailAddress"), String.Empty)
            Results.Add(C)
        Next
        Return Results
    End Function

    ''' <summary>
    ''' Lists employees whose Inactive is not 1. A row with Null in Inactive is also excluded,
    ''' because Null &lt;&gt; 1 is not true in SQL. BNAME is the only name column read, and it fills
    ''' both Name and LastName.
    ''' </summary>
    Public Overrides Function GetEmployees() As List(Of EmployeeItem)
        Dim Results As New List(Of EmployeeItem)

        Dim SQL As String = String.Empty
        SQL &= " SELECT Employee.BOOKMARK AS EmployeeID, Employee.BNAME AS LastName"
        SQL &= " FROM Employee"
        SQL &= " WHERE Inactive <> 1"

        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each R As DataRow In Data.Rows
            Dim E As New EmployeeItem()
            E.LastName = R("LastName")
            E.Name = R("LastName")
            E.EmployeeID = R("EmployeeID")
            Results.Add(E)
        Next

        Return Results
    End Function

    Public Overrides Function GetTeamChatMostRecent() As TeamChatItem
        ' Returns a new empty item without reading the database.
        Return New TeamChatItem()
    End Function

    ''' <summary>
    ''' Returns every non-blank Description from PhoneDesc in the order the table returns them; Null
    ''' and empty descriptions are skipped.
    ''' </summary>
    Public Overrides Function GetPhoneDescriptions() As List(Of String)
        Dim Results As New List(Of String)

        Dim SQL As String = "select * from PhoneDesc"
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each R As DataRow In DT.Rows
            If Utilities.CheckDbNull(R("Description"), String.Empty) <> String.Empty Then
                Results.Add(R("Description"))
            End If
        Next

        Return Results
    End Function


    ''' <summary>
    ''' Maps rows from the two GetRecommendations queries. RecommendationID is always set to an
    ''' empty string because neither query selects an ID. Customer and Vehicle are attached only
    ''' when their ID is above zero.
    ''' </summary>
    Private Function ParseRecommendationsDataTable(Results As DataTable) As List(Of RecommendationItem)
        Dim FinalResults As New List(Of RecommendationItem)()
        For Each R As DataRow In Results.Rows
            Dim Recommendation As New RecommendationItem()

            Recommendation.RecommendationID = String.Empty
            Recommendation.RecommendText = R("RecommendText")
            Recommendation.RecommendDate = R("RecommendDate")
            Recommendation.CategoryID = Utilities.CheckDbNull(R("CategoryID"), String.Empty)
            Recommendation.Category = Utilities.CheckDbNull(R("Category"), String.Empty)

            If R("CustomerID") > 0 Then
                Dim Customer As New CustomerItem()
                Customer.CustomerID = R("CustomerID")
                Customer.Company = Utilities.CheckDbNull(R("Company"), String.Empty)
                Customer.FirstName = Utilities.CheckDbNull(R("FirstName"), String.Empty)
                Customer.LastName = Utilities.CheckDbNull(R("LastName"), String.Empty)
                Recommendation.Customer = Customer
            End If

            If R("VehicleID") > 0 Then
                Dim Vehicle As New VehicleItem()
                Vehicle.VehicleID = R("VehicleID")
                Vehicle.Year = Utilities.CheckDbNull(R("VehicleYear"), String.Empty)
                Vehicle.Make = Utilities.CheckDbNull(R("VehicleMake"), String.Empty)
                Vehicle.Model = Utilities.CheckDbNull(R("VehicleModel"), String.Empty)
                Recommendation.Vehicle = Vehicle
            End If

            FinalResults.Add(Recommendation)
        Next

        Return FinalResults
    End Function

    ''' <summary>
    ''' All three joins are INNER, so a recommendation whose vehicle, customer or category row is
    ''' missing does not appear. A non-numeric VehicleID throws through SqlNumber.
    ''' </summary>
    Public Overrides Function GetRecommendations(Vehicle As VehicleItem) As List(Of RecommendationItem)
        Dim SQL As String
        SQL = String.Empty

        SQL &= " SELECT  Recommendations.RecommendDate, Recommendations.RecommendText, "
        SQL &= "            Customers.cust_ID AS CustomerID, Customers.firstname, Customers.lastname, Customers.company, "
        SQL &= "            Category.Code AS CategoryID, Category.Description AS Category, "
        SQL &= "            Vehicle.Vehicle_ID AS VehicleID, Vehicle.Year AS VehicleYear, Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel"
        SQL &= " FROM ((Vehicle INNER JOIN Recommendations ON Vehicle.Vehicle_ID = Recommendations.Vehicle_ID) "
        SQL &= "            INNER JOIN Customers ON Vehicle.Cust_ID = Customers.cust_ID) "
        SQL &= "            INNER JOIN Category ON Recommendations.category = Category.Code "
        SQL &= " WHERE Recommendations.Vehicle_ID = {0} "
        SQL &= " ORDER BY Customers.lastname "

        SQL = String.Format(SQL, SqlNumber(Vehicle.VehicleID))

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        Return ParseRecommendationsDataTable(Results)
    End Function

    Public Overrides Function GetRecommendations(StartDate As Date, EndDate As Date) As List(Of RecommendationItem)
        Dim SQL As String
        SQL = String.Empty

        SQL &= " SELECT  Recommendations.RecommendDate, Recommendations.RecommendText, "
        SQL &= "            Customers.cust_ID AS CustomerID, Customers.firstname, Customers.lastname, Customers.company, "
        SQL &= "            Category.Code AS CategoryID, Category.Description AS Category, "
        SQL &= "            Vehicle.Vehicle_ID AS VehicleID, Vehicle.Year AS VehicleYear, Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel"
        SQL &= " FROM ((Vehicle INNER JOIN Recommendations ON Vehicle.Vehicle_ID = Recommendations.Vehicle_ID) "
        SQL &= "            INNER JOIN Customers ON Vehicle.Cust_ID = Customers.cust_ID) "
        SQL &= "            INNER JOIN Category ON Recommendations.category = Category.Code "
        ' The end literal gets 23:59:59 added inside the # marks, so the whole EndDate day is
        ' included, while the start bound is midnight of StartDate.
        SQL &= " WHERE Recommendations.RecommendDate between #{0}# AND #{1} 23:59:59#"
        SQL &= " ORDER BY Lastname"

        SQL = String.Format(SQL, StartDate.ToString("MM/dd/yyyy"), EndDate.ToString("MM/dd/yyyy"))

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        Return ParseRecommendationsDataTable(Results)
    End Function


    ''' <summary>
    ''' Only keys already in SettingsDictionary are overwritten; stored keys the dictionary lacks
    ''' are ignored, and keys with no stored row keep the values the caller put in. Only keys
    ''' starting with "BOT." are read. The same dictionary is changed in place and returned.
    ''' </summary>
    Protected Overrides Function GetSettings(SettingsDictionary As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Dim Results As DataRowCollection = _DatabaseConnection.FillDataTable("SELECT [key], [VALUE] FROM SharedSettings WHERE [Key] LIKE 'BOT.%'").Rows
        For Each R As DataRow In Results
            If SettingsDictionary.ContainsKey(R("Key")) Then SettingsDictionary(R("Key")) = R("Value")
        Next

        Return SettingsDictionary
    End Function


    ''' <summary>
    ''' Reads one row of shop details. TOP 1 without ORDER BY takes whichever row comes first, and
    ''' with no rows an empty ShopItem is returned, not Nothing. The phone is stored as digits only.
    ''' </summary>
    Public Overrides Function GetShop() As ShopItem
        Dim Shop As New ShopItem()
        Dim SQL As String
        SQL = String.Empty
        SQL &= " SELECT TOP 1 [Shop Information].ID, "
        SQL &= " ShopNumber, [Shop Name] AS ShopName, "
        SQL &= " Address, City, State, Zip AS ZipCode, "
        SQL &= " Phone, Fax, License1, License2, Slogan, Comment"
        SQL &= " FROM [Shop Information];"

        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If Data.Rows.Count = 1 Then
            Dim R As DataRow = Data.Rows(0)

            Shop.Name = R("ShopName")
            Shop.Address = R("Address")
            Shop.City = R("City")
            Shop.State = R("State")
            Shop.Zip = R("ZipCode")
            Shop.Phone = R("Phone")
            Shop.Phone = Utilities.RemoveNonNumeric(Shop.Phone)
        End If
        Return Shop
    End Function

    ''' <summary>
    ''' The list always holds the one shop from GetShop, which matches IsMultiLocation returning
    ''' False.
    ''' </summary>
    Public Overrides Function GetShops() As List(Of ShopItem)
        Dim Results As New List(Of ShopItem)
        Results.Add(GetShop())
        Return Results
    End Function


    Public Overrides Function GetTeamChat(CurrentUser As EmployeeItem, ChattingWithEmployee As EmployeeItem) As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' Maps BOT_Text_Transaction rows. The direction text goes back through DirectionFromString,
    ''' the reverse of the DirectionToString used when rows are written. Null CustID, MsgGuid or
    ''' CustName become empty strings, so each message has a Customer object even when no customer
    ''' is linked.
    ''' </summary>
    Private Function ParseTextMessageDataTable(Results As DataTable) As List(Of TextMessageItem)
        Dim FinalResults As New List(Of TextMessageItem)()
        For Each R As DataRow In Results.Rows
            Dim TextMessage As New TextMessageItem()

            TextMessage.Direction = TextMessageItem.DirectionFromString(CStr(R("direction")))
            TextMessage.Phone = R("phonenum")
            TextMessage.Message = R("textmessage")
            TextMessage.TimeSent = R("TimeSent")
            TextMessage.Customer = New CustomerItem(If(IsDBNull(R("CustID")), "", R("CustID").ToString()))
            TextMessage.MessageGuid = If(IsDBNull(R("msgGuid")), "", R("msgGuid").ToString())
            TextMessage.ContactName = If(IsDBNull(R("CustName")), "", R("CustName").ToString())
            FinalResults.Add(TextMessage)
        Next

        Return FinalResults
    End Function

    Public Overrides Function GetTextMessages(NumberOfMessages As Integer) As List(Of TextMessageItem)
        ' Newest first, limited to NumberOfMessages rows. DISTINCT drops rows that match in every
        ' column, so the same piece stored twice comes back once.
        Dim SQL As String = "SELECT DISTINCT TOP {0}  *  from BOT_Text_Transaction ORDER BY TimeSent DESC"
        SQL = String.Format(SQL, NumberOfMessages.ToString())
        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

    Public Overrides Function GetTextMessagesByCustomer(Customer As CustomerItem) As List(Of TextMessageItem)
        ' Oldest first, for showing one conversation. A non-numeric customer ID throws through
        ' SqlNumber.
        Dim SQL As String = "SELECT DISTINCT  *  from BOT_Text_Transaction Where CustID = {0} ORDER BY TimeSent ASC"
        SQL = String.Format(SQL, SqlNumber(Customer.CustomerID))
        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

    Public Overrides Function GetTextMessagesByCustomerPhone(Phone As PhoneNumberItem) As List(Of TextMessageItem)
        ' The phone is compared as stored, and InsertTextMessageTransaction stores
        ' TextMessage.Phone exactly as given, so the caller must pass the number in the same form
        ' it was saved in.
        Dim SQL As String = "SELECT DISTINCT  *  from BOT_Text_Transaction Where PhoneNum = '{0}' ORDER BY TimeSent ASC"
        SQL = String.Format(SQL, Utilities.Parameter(Phone.PhoneNumber))
        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function
    ''' <summary>
    ''' Returns the template with that ID, or Nothing when none matches; a non-numeric ID throws
    ''' through SqlNumber before the query runs.
    ''' </summary>
    Public Overrides Function GetTextMessageTempate(ByRef inID As String) As TitleDescriptionItem

        Dim SQL As String = "select * from BOT_Text_Template where templateid = " & SqlNumber(inID)

        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)

        If Data.Rows.Count > 0 Then
            Return New TitleDescriptionItem(Data.Rows(0)("TemplateID"), Data.Rows(0)("TemplateName"), Data.Rows(0)("TemplateMessage"))
        Else
            Return Nothing
        End If


    End Function
    ''' <summary>
    ''' Returns every template in table order; TemplateShow is not read, so no template is hidden
    ''' here.
    ''' </summary>
    Public Overrides Function GetTextMessageTemplates() As List(Of TitleDescriptionItem)
        Dim Results As New List(Of TitleDescriptionItem)

        Dim SQL As String = "SELECT * FROM BOT_Text_Template  "

        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each R As DataRow In Data.Rows
            Dim Tmp As New TitleDescriptionItem(R("TemplateID").ToString(), R("TemplateName"), (R("TemplateMessage")))
            Results.Add(Tmp)
        Next
        Return Results

    End Function


    ''' <summary>
    ''' Returns Nothing for a non-numeric ID or when the query does not return exactly one row. The
    ''' result carries the caller's VehicleID, and Null text columns become empty strings.
    ''' </summary>
    Public Overrides Function GetVehicle(Vehicle As VehicleItem) As VehicleItem
        Dim Result As VehicleItem = Nothing

        If IsNumeric(Vehicle.VehicleID) Then
            Dim SQL As String
            SQL = String.Empty
            SQL &= "  SELECT vehicle.[Year] AS VehicleYear, vehicle.[Make] AS VehicleMake, vehicle.[Model] AS VehicleModel,  "
            SQL &= "            vehicle.UnitNo, vehicle.License, vehicle.Vin"
            SQL &= " FROM vehicle"
            SQL &= " WHERE Vehicle_ID = {0}"
            SQL = String.Format(SQL, Vehicle.VehicleID)

            Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
            If DT.Rows.Count = 1 Then
                Dim R As DataRow = DT.Rows(0)
                Result = New VehicleItem()
                Result.VehicleID = Vehicle.VehicleID
                Result.Year = Utilities.CheckDbNull(R("VehicleYear"), String.Empty)
                Result.Make = Utilities.CheckDbNull(R("VehicleMake"), String.Empty)
                Result.Model = Utilities.CheckDbNull(R("VehicleModel"), String.Empty)
                Result.License = Utilities.CheckDbNull(R("License"), String.Empty)
                Result.VIN = Utilities.CheckDbNull(R("Vin"), String.Empty)
                Result.UnitNumber = Utilities.CheckDbNull(R("UnitNo"), String.Empty)
            End If
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Lists every Status row of type EST, RO or INV. Both joins are INNER, so an order whose
    ''' vehicle or customer row is missing is not listed.
    ''' </summary>
    Public Overrides Function GetWorkInProgress() As List(Of WorkOrderItem)
        Dim Results As New List(Of WorkOrderItem)
        Dim SQL As String
        SQL = String.Empty
        SQL &= "SELECT s.cust_id AS CustomerID, s.Vehicle_ID AS VehicleID, s.type AS OrderType, "
        SQL &= "        s.lineno AS OrderID,  s.recno AS OrderNumber, "
        SQL &= "        Customers.firstname, Customers.lastname, Customers.company, "
        SQL &= "        v.[Year] AS VehicleYear,  v.Make AS VehicleMake, v.Model AS VehicleModel, odom_in As OdometerIn, odom_out as OdometerOut "
        SQL &= " FROM (Status AS s INNER JOIN vehicle AS v ON s.vehicle_id = v.vehicle_id) "
        SQL &= "        INNER JOIN Customers ON s.cust_ID = Customers.cust_ID "
        SQL &= " WHERE s.type in ('EST', 'RO', 'INV') "
        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each R As DataRow In Data.Rows
            Dim Order As New WorkOrderItem()
            Order.WorkOrderID = R("OrderID")
            ' Recno is compared as text with "0". Recno 1042 gives "1042" > "0", so 1042 is used;
            ' Recno 0 gives "0", which is not greater, so the line number stands in. Text that
            ' sorts below "0", such as "-5", also falls back.
            If Not String.IsNullOrEmpty(R("OrderNumber")) AndAlso R("OrderNumber").ToString() > "0" Then
                Order.WorkOrderNumber = R("OrderNumber")
            Else
                Order.WorkOrderNumber = Order.WorkOrderID
            End If
            Order.OdometerIn = R("OdometerIn")
            Order.OdometerOut = R("OdometerOut")
            ' The WHERE clause allows only these three types, so every listed order gets a type
            ' here.
            Select Case R("OrderType")
                Case "EST"
                    Order.WorkOrderType = WorkOrderItem.OrderType.Estimate
                Case "RO"
                    Order.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                Case "INV"
                    Order.WorkOrderType = WorkOrderItem.OrderType.Invoice

            End Select

            If R("CustomerID") > 0 Then
                Dim Customer As New CustomerItem()
                Customer.CustomerID = R("CustomerID")
                Customer.Company = Utilities.CheckDbNull(R("Company"), String.Empty)
                Customer.FirstName = Utilities.CheckDbNull(R("FirstName"), String.Empty)
                Customer.LastName = Utilities.CheckDbNull(R("LastName"), String.Empty)
                Order.Customer = Customer
            End If

            If R("VehicleID") > 0 Then
                Dim Vehicle As New VehicleItem()
                Vehicle.VehicleID = R("VehicleID")
                Vehicle.Year = Utilities.CheckDbNull(R("VehicleYear"), String.Empty)
                Vehicle.Make = Utilities.CheckDbNull(R("VehicleMake"), String.Empty)
                Vehicle.Model = Utilities.CheckDbNull(R("VehicleModel"), String.Empty)
                Order.Vehicle = Vehicle
            End If

            Results.Add(Order)
        Next

        Return Results
    End Function

    ''' <summary>
    ''' Looks the order up by its line number. The LEFT JOINs let an order without a matching
    ''' customer or vehicle row still load, with Customer and Vehicle left unset. Any type other
    ''' than EST or RO maps to Invoice. Returns Nothing unless exactly one row matches.
    ''' </summary>
    Public Overrides Function GetWorkOrder(WorkOrder As WorkOrderItem) As WorkOrderItem
        Dim Result As WorkOrderItem = Nothing

        Dim SQL As String
        SQL = String.Empty
        SQL &= " SELECT Status.lineno AS OrderID, Status.Recno AS OrderNumber, Status.type AS OrderType, "
        SQL &= "             Status.cust_ID AS CustomerID,  Customers.firstname, Customers.lastname, Customers.company, "
        SQL &= "             Status.vehicle_ID AS VehicleID, Vehicle.Year AS VehicleYear, Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel,  odom_in As OdometerIn, odom_out as OdometerOut, sched as OrderDate    "
        SQL &= " FROM (Status LEFT JOIN Customers ON Status.cust_ID = Customers.cust_ID) LEFT JOIN Vehicle ON Status.vehicle_ID = Vehicle.Vehicle_ID "
        SQL &= " WHERE Status.Lineno = {0} "
        SQL = String.Format(SQL, SqlNumber(WorkOrder.WorkOrderID))

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)

        If Results.Rows.Count = 1 Then
            Dim R As DataRow = Results.Rows(0)

            Result = New WorkOrderItem()
            Result.WorkOrderID = R("OrderID")
            Result.WorkOrderNumber = R("OrderNumber")
            Result.OdometerIn = R("OdometerIn")
            Result.OdometerOut = R("OdometerOut")
            Result.OrderDate = R("OrderDate")
            Select Case R("OrderType")
                Case "EST"
                    Result.WorkOrderType = WorkOrderItem.OrderType.Estimate
                Case "RO"
                    Result.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                Case Else
                    Result.WorkOrderType = WorkOrderItem.OrderType.Invoice
            End Select

            ' Null IDs come from the LEFT JOIN finding no row; checking IsDBNull first keeps the >
            ' 0 test from running on DBNull.
            If Not IsDBNull(R("CustomerID")) AndAlso R("CustomerID") > 0 Then
                Dim Customer As New CustomerItem()
                Customer.CustomerID = R("CustomerID")
                Customer.Company = Utilities.CheckDbNull(R("company"), String.Empty)
                Customer.FirstName = Utilities.CheckDbNull(R("firstname"), String.Empty)
                Customer.LastName = Utilities.CheckDbNull(R("lastname"), String.Empty)
                Result.Customer = Customer
            End If

            If Not IsDBNull(R("VehicleID")) AndAlso R("VehicleID") > 0 Then
                Dim Vehicle As New VehicleItem()
                Vehicle.VehicleID = R("VehicleID")
                Vehicle.Year = Utilities.CheckDbNull(R("VehicleYear"), String.Empty)
                Vehicle.Make = Utilities.CheckDbNull(R("VehicleMake"), String.Empty)
                Vehicle.Model = Utilities.CheckDbNull(R("VehicleModel"), String.Empty)
                Result.Vehicle = Vehicle
            End If

        End If

        Return Result
    End Function

    ''' <summary>
    ''' Loads the order open in another program's window. The main window is sought first by a fixed
    ''' window class, then by four fixed titles in turn. Its second dialog child holds the order
    ''' number in its first Edit box. A static label reading "Estimate # " marks the number as a
    ''' line number; otherwise it is an order number translated to a line number through Status.
    ''' Returns Nothing when no window, no numeric text or no matching row is found.
    ''' </summary>
    Public Overrides Function GetWorkOrderFromScreen() As WorkOrderItem
        Dim Result As WorkOrderItem = Nothing


        Dim WorkOrderHandle As IntPtr = Win32Helper.FindWindow("Afx:400000:b:10003:6:6e750233", Nothing)
        If WorkOrderHandle = IntPtr.Zero Then WorkOrderHandle = Win32Helper.FindWindow(Nothing, "ShopKey5 Shop Management")
        If WorkOrderHandle = IntPtr.Zero Then WorkOrderHandle = Win32Helper.FindWindow(Nothing, "ShopKey5 Service Writer")
        If WorkOrderHandle = IntPtr.Zero Then WorkOrderHandle = Win32Helper.FindWindow(Nothing, "ManagerPlus")
        If WorkOrderHandle = IntPtr.Zero Then WorkOrderHandle = Win32Helper.FindWindow(Nothing, "Manager")
        If WorkOrderHandle <> IntPtr.Zero Then
            Dim ShopKeyTabContainer As IntPtr = Win32Helper.FindWindowEx(WorkOrderHandle, IntPtr.Zero, "#32770", Nothing)
            ' FindWindowEx starts after the child given, so passing the first dialog found moves
            ' on to the second dialog child of the window.
            ShopKeyTabContainer = Win32Helper.FindWindowEx(WorkOrderHandle, ShopKeyTabContainer, "#32770", Nothing)
            Dim OrderNumberHandle As IntPtr = Win32Helper.FindWindowEx(ShopKeyTabContainer, IntPtr.Zero, "Edit", Nothing)
            Dim OrderNumber As String = Win32Helper.GetTextFromHandle(OrderNumberHandle)

            If OrderNumber <> String.Empty AndAlso IsNumeric(OrderNumber) Then
                Dim IsEstimate As Boolean = False
                Dim EstimateHandle As IntPtr = Win32Helper.FindWindowEx(ShopKeyTabContainer, IntPtr.Zero, "Static", "Estimate # ")
                If EstimateHandle <> IntPtr.Zero Then
                    IsEstimate = True
                End If
                If Not IsEstimate Then
                    ' An RO or invoice shows its Recno, but GetWorkOrder looks orders up by
                    ' lineno. For example, screen text 1042 whose Status row has lineno 7731
                    ' becomes a lookup of 7731.
                    Dim SQL As String = "SELECT lineno from [Status] where Recno = " & OrderNumber
                    OrderNumber = _DatabaseConnection.Scalar(SQL)
                End If

                ' Scalar yields Nothing when no Status row has that Recno, and the test stops
                ' GetWorkOrder from being called with it.
                If OrderNumber IsNot Nothing Then Result = GetWorkOrder(New WorkOrderItem(OrderNumber))

            End If

        End If

        Return Result
    End Function


    ''' <summary>
    ''' Reads first, then updates the row when exactly one row has the key and inserts otherwise, so
    ''' a key already stored twice gets a third row. Value must not be Nothing, since ToString is
    ''' called on it, and its single quotes are doubled for the SQL literal.
    ''' </summary>
    Protected Overrides Sub InsertOrUpdateSetting(Key As String, Value As Object)
        Dim SQL As String = String.Format("SELECT [value] from SharedSettings WHERE [key] = '{0}'", Utilities.Parameter(Key))
        Dim T As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If T.Rows.Count = 1 Then
            SQL = "UPDATE SharedSettings  set [value] = '{1}' where [key] = '{0}'"
            _DatabaseConnection.Execute(String.Format(SQL, Utilities.Parameter(Key), Value.ToString().Replace("'", "''")))
        Else
            SQL = "insert into SharedSettings ([key], [value])  values ('{0}', '{1}') "
            _DatabaseConnection.Execute(String.Format(SQL, Utilities.Parameter(Key), Value.ToString().Replace("'", "''")))
        End If

    End Sub

    ''' <summary>
    ''' ODBC uses positional ? markers, so the parameter names are ignored and the AddWithValue
    ''' calls must stay in column order. A missing receiver is stored as Null, and DateTimeStamp
    ''' comes from the database's NOW(). SentFromUser must not be Nothing.
    ''' </summary>
    Public Overrides Sub InsertTeamChat(TeamChat As TeamChatItem)
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO  BOT_Mobile_TeamChat (SentFromUserID, SentToUserID, MessageText, DateTimeStamp )"
        SQL &= "      VALUES  (?, ?, ?, NOW())"

        Dim Command As New OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@SentFromUserID", TeamChat.SentFromUser.EmployeeID)
        Command.Parameters.AddWithValue("@SentToUserID", If(TeamChat.SentToUser Is Nothing, DBNull.Value, TeamChat.SentToUser.EmployeeID))
        Command.Parameters.AddWithValue("@MessageText", TeamChat.MessageText)
        _DatabaseConnection.Execute(Command)
    End Sub

    ''' <summary>
    ''' Inserts the template, then reads its new ID back by matching both texts. TOP 1 has no ORDER
    ''' BY, so when two templates share the same name and message, either ID may come back.
    ''' </summary>
    Public Overrides Function InsertTextMessageTemplate(TextTemplate As TitleDescriptionItem) As Integer
        Dim SQL As String = String.Empty
        SQL = " INSERT INTO BOT_Text_Template(TemplateName, TemplateMessage) "
        SQL &= " VALUES('{0}', '{1}') "
        SQL = String.Format(SQL, Utilities.Parameter(TextTemplate.Title), Utilities.Parameter(TextTemplate.Description))
        _DatabaseConnection.Execute(SQL)

        SQL = " SELECT TOP 1 TemplateID"
        SQL &= " FROM BOT_Text_Template"
        SQL &= " WHERE TemplateName = '{0}'"
        SQL &= "      AND TemplateMessage = '{1}'"
        Return _DatabaseConnection.Scalar(String.Format(SQL, Utilities.Parameter(TextTemplate.Title), Utilities.Parameter(TextTemplate.Description)))
    End Function

    ''' <summary>
    ''' Splits the message into 160-character pieces and stores each as its own row with the same
    ''' phone, time, direction, customer, GUID and name. A 350-character message gives pieces of
    ''' 160, 160 and 30 (Count 0, 160, 320; the loop stops at 480). An empty message runs the Do
    ''' once and stores one empty row. Returns True whenever no exception is thrown.
    ''' </summary>
    Public Overrides Function InsertTextMessageTransaction(TextMessage As TextMessageItem) As Boolean
        Dim Messages As New List(Of String)

        Dim Count As Integer = 0
        Do
            ' Substring(Count) is the text not yet taken; when more than 160 characters remain,
            ' exactly 160 are taken, otherwise the rest.
            If TextMessage.Message.Substring(Count).Length > 160 Then
                Messages.Add(TextMessage.Message.Substring(Count, 160))
            Else
                Messages.Add(TextMessage.Message.Substring(Count))
            End If
            Count += 160
        Loop Until Count >= TextMessage.Message.Length


        For Each sMessage As String In Messages


            Dim SQL As String = String.Empty
            SQL &= " INSERT INTO BOT_Text_Transaction (PhoneNum, TextMessage, TimeSent, Direction, CustID, msgGUID, CustName)"
            SQL &= " VALUES(?,?,?,?,?,?,?)"
            ' A message without a customer is given an empty CustomerItem, which changes the
            ' caller's object, so the CustID parameter below can always read CustomerID.
            If TextMessage.Customer Is Nothing Then TextMessage.Customer = New CustomerItem()

            Dim Command As New OdbcCommand(SQL)
            ' Parameter order must match the column list above, because ODBC binds ? markers by
            ' position, not by name.
            Command.Parameters.AddWithValue("PhoneNum", TextMessage.Phone)
            Command.Parameters.AddWithValue("TextMessage", sMessage)
            Command.Parameters.AddWithValue("TimeSent", TextMessage.TimeSent)
            Command.Parameters.AddWithValue("Direction", TextMessageItem.DirectionToString(TextMessage.Direction))
            Command.Parameters.AddWithValue("CustID", Utilities.MakeDbNull(TextMessage.Customer.CustomerID, String.Empty))
            Command.Parameters.AddWithValue("msgGUID", TextMessage.MessageGuid)
            Command.Parameters.AddWithValue("CustName", TextMessage.ContactName)
            _DatabaseConnection.Execute(Command)

        Next


        Return True
    End Function

    Public Overrides Function IsMultiLocation() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Updates only the note and the date and time. The date is written with a 12-hour clock and
    ''' AM/PM, so 2:30 PM is written as 02:30:00 PM. A non-numeric AppointmentID throws through
    ''' SqlNumber.
    ''' </summary>
    Public Overrides Sub UpdateAppointment(Appointment As AppointmentItem)
        Dim SQL As String = "UPDATE Schedule SET [Notes] = '{1}', sched = {2} WHERE KeyUnique = {0}"
        SQL = String.Format(SQL, SqlNumber(Appointment.AppointmentID), Utilities.Parameter(Appointment.Note), "#" & Appointment.AppointmentDate.ToString("MM/dd/yyyy hh:mm:ss tt") & "#")
        _DatabaseConnection.Execute(SQL)
    End Sub

    ''' <summary>
    ''' The ID goes through SqlNumber and so must be numeric; both texts are replaced in one
    ''' statement.
    ''' </summary>
    Public Overrides Sub UpdateTextMessageTemplate(TextTemplate As TitleDescriptionItem)
        Dim SQL As String = String.Empty
        SQL &= " UPDATE [BOT_Text_Template]"
        SQL &= "    SET [TemplateName] = '{1}' "
        SQL &= "       ,[TemplateMessage] = '{2}' "
        SQL &= "  WHERE [TemplateID] = {0}"
        SQL = String.Format(SQL, SqlNumber(TextTemplate.ID), Utilities.Parameter(TextTemplate.Title), Utilities.Parameter(TextTemplate.Description))
        _DatabaseConnection.Execute(SQL)
    End Sub

    ''' <summary>
    ''' Estimates miles per day from one stored history reading to CurrentOdometer. Each history row
    ''' counts its larger odometer value; rows with both values 0 are skipped. The ascending sort
    ''' with TOP 1 picks the row whose reading is smallest. It returns 0 with no history, when the
    ''' reading was posted today or later, or when the result is negative.
    ''' </summary>
    Public Overrides Function GetVehicleOdometerPerDay(Vehicle As VehicleItem, CurrentOdometer As Integer) As Integer
        Dim Result As Integer = 0

        Dim SQL As String = String.Empty
        SQL &= "                 SELECT TOP 1 iif(odom_in > odom_out, odom_in, odom_out) as Odom, DatePosted from [History]"
        SQL &= "            where (odom_in <> 0 OR odom_out <> 0) and vehicle_id =  {0}"
        SQL &= "                 Order By iif(odom_in > odom_out, odom_in, odom_out)"
        SQL = String.Format(SQL, SqlNumber(Vehicle.VehicleID))
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If DT.Rows.Count > 0 Then
            Dim LastOdometer As Integer = DT.Rows(0)("Odom")
            Dim LastDate As Date = DT.Rows(0)("DatePosted")

            Dim NewOdometer As Integer = CurrentOdometer
            Dim NewDate As Date = Date.Today

            Dim NumberOfDays As Integer = DateDiff(DateInterval.Day, LastDate, NewDate)
            Dim NumberOfMiles As Integer = NewOdometer - LastOdometer
            If NumberOfDays > 0 Then
                ' The / division yields a Double that is rounded to Integer when assigned, with
                ' halves going to the even number. A reading of 40000 posted 100 days ago and
                ' CurrentOdometer 43000 give 3000 / 100 = 30; 1000 miles over 3 days gives 333.
                Result = NumberOfMiles / NumberOfDays
                If Result < 0 Then
                    Result = 0
                End If
            End If

        End If

        Return Result
    End Function


    ''' <summary>
    ''' The new key is the counter file's schedule value plus one, and that value is written back
    ''' after the insert call. With 5120 in the file, the appointment gets key 5121 and the file
    ''' then holds 5121. The appointment's ID is set on the caller's object, which is also returned.
    ''' Customer must not be Nothing.
    ''' </summary>
    Public Overrides Function InsertAppointment(Appointment As AppointmentItem) As AppointmentItem

        Dim UseHelper As New LastUsedHelper()

        Appointment.AppointmentID = CInt(UseHelper.ReadScheduleID()) + 1

        Dim SQL As String = String.Empty

        SQL &= "INSERT INTO Schedule(keyUnique, sched, custname, notes, recordtype, nCustNo, category, estlaborhours)"
        ' INSERT with a SELECT and no FROM adds exactly one row in Access SQL. recordtype is
        ' always 0, and the ? markers bind by position, so the AddWithValue order below follows
        ' the column list.
        SQL &= "SELECT ?, ?, ?, ?, 0, ?, ?, ? "
        Dim Command As New OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@keyUnique", CInt(Appointment.AppointmentID))
        Command.Parameters.AddWithValue("@sched", Appointment.AppointmentDate)
        Command.Parameters.AddWithValue("@custname", Appointment.Customer.ToString())
        Command.Parameters.AddWithValue("@notes", Appointment.Note)
        Command.Parameters.AddWithValue("@nCustNo", Appointment.Customer.CustomerID)
        Command.Parameters.AddWithValue("@category", Appointment.CategoryID)
        Command.Parameters.AddWithValue("@estlaborhours", Appointment.Hours)
        _DatabaseConnection.ExecuteAsync(Command)

        UseHelper.WriteScheduleID(Appointment.AppointmentID)

        Return Appointment

    End Function

    ''' <summary>
    ''' Returns all black-out dates, earliest first.
    ''' </summary>
    Public Overrides Function GetBlackOutDates() As List(Of DateTime)
        Dim Result As New List(Of DateTime)()
        Dim DT As DataTable = _DatabaseConnection.FillDataTable("SELECT BlackOutDate FROM  BOT_LSP_BlackOut ORDER BY BlackOutDate")
        For Each R As DataRow In DT.Rows
            Result.Add(R("BlackOutDate"))
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Matches on the date part only, as a #yyyy-MM-dd# date literal.
    ''' </summary>
    Public Overrides Sub DeleteBlackOutDate(BlackOutDate As Date)
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_LSP_BlackOut WHERE BlackOutDate =  #{0}# ", BlackOutDate.Date.ToString("yyyy-MM-dd")))
    End Sub

    ''' <summary>
    ''' Only the date part is stored, in yyyy-MM-dd form where the dashes are fixed text, so
    ''' DeleteBlackOutDate can match the same day exactly.
    ''' </summary>
    Public Overrides Sub InsertBlackOutDate(BlackOutDate As Date)
        _DatabaseConnection.Execute(String.Format("INSERT INTO  BOT_LSP_BlackOut  (BlackOutDate) VALUES (#{0}#)", BlackOutDate.Date.ToString("yyyy-MM-dd")))
    End Sub

    ''' <summary>
    ''' Inserts nothing when CategoryID is empty, and returns the same object in both cases. Vehicle
    ''' must not be Nothing. DateEntered comes from the database's NOW(), and FollowUpDate is always
    ''' set to one fixed date.
    ''' </summary>
    Public Overrides Function InsertRecommendation(Recommendation As RecommendationItem) As RecommendationItem
        If Recommendation.CategoryID <> String.Empty Then
            Dim SQL As String = String.Empty
            SQL &= " 		INSERT INTO Recommendations (Vehicle_Id, RecommendDate, RecommendText, DateEntered, [category], FollowUpDate)"
            SQL &= " 		SELECT ?, ?, ?, NOW(), ?, '1970-01-01'"
            Dim Command As New OdbcCommand(SQL)
            Command.Parameters.AddWithValue("@VehicleID", Recommendation.Vehicle.VehicleID)
            ' Formatting the date and parsing it back with the invariant culture keeps the day and
            ' replaces the time with 7:00:00 PM, so a recommendation dated 09:15 on some day is
            ' stored at 19:00 on that day.
            Command.Parameters.AddWithValue("@RecommendDate", Date.Parse(Recommendation.RecommendDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 7:00:00 PM", System.Globalization.CultureInfo.InvariantCulture))
            Command.Parameters.AddWithValue("@Note", Recommendation.RecommendText)
            Command.Parameters.AddWithValue("@CategoryID", Recommendation.CategoryID)
            _DatabaseConnection.Execute(Command)

        End If
        Return Recommendation
    End Function

    ''' <summary>
    ''' Reads the odometer from the same window that GetWorkOrderFromScreen uses and returns the
    ''' larger of the in and out values, or the one that is numeric. It returns 0 when no window is
    ''' found, when neither value is numeric, or when any step throws.
    ''' </summary>
    Public Overrides Function GetVehicleOdometerFromScreen() As Integer
        Dim Result As Integer = 0
        Dim WorkOrderHandle As IntPtr = Win32Helper.FindWindow("Afx:400000:b:10003:6:6e750233", Nothing)
        If WorkOrderHandle = IntPtr.Zero Then WorkOrderHandle = Win32Helper.FindWindow(Nothing, "ShopKey5 Shop Management")
        If WorkOrderHandle = IntPtr.Zero Then WorkOrderHandle = Win32Helper.FindWindow(Nothing, "ShopKey5 Service Writer")
        If WorkOrderHandle = IntPtr.Zero Then WorkOrderHandle = Win32Helper.FindWindow(Nothing, "ManagerPlus")
        If WorkOrderHandle = IntPtr.Zero Then WorkOrderHandle = Win32Helper.FindWindow(Nothing, "Manager")
        If WorkOrderHandle <> IntPtr.Zero Then
            Dim ShopKeyTabContainer As IntPtr = Win32Helper.FindWindowEx(WorkOrderHandle, IntPtr.Zero, "#32770", Nothing)
            ShopKeyTabContainer = Win32Helper.FindWindowEx(WorkOrderHandle, ShopKeyTabContainer, "#32770", Nothing)
            ' Goes one level deeper than GetWorkOrderFromScreen: the first dialog inside the
            ' window's second dialog child holds the odometer boxes.
            ShopKeyTabContainer = Win32Helper.FindWindowEx(ShopKeyTabContainer, IntPtr.Zero, "#32770", Nothing)

            Dim OdometerInHandle As IntPtr = Win32Helper.FindWindowEx(ShopKeyTabContainer, IntPtr.Zero, "Edit", Nothing)
            ' Each call continues after the handle it is given, so this and the next line step to
            ' the third Edit box (odometer in), and the line after takes the fourth (odometer
            ' out).
            OdometerInHandle = Win32Helper.FindWindowEx(ShopKeyTabContainer, OdometerInHandle, "Edit", Nothing)
            OdometerInHandle = Win32Helper.FindWindowEx(ShopKeyTabContainer, OdometerInHandle, "Edit", Nothing)
            Dim OdometerOutHandle As IntPtr = Win32Helper.FindWindowEx(ShopKeyTabContainer, OdometerInHandle, "Edit", Nothing)
            Try
                Dim Odom_In As String = Win32Helper.GetTextFromHandle(OdometerInHandle)
                Dim Odom_Out As String = Win32Helper.GetTextFromHandle(OdometerOutHandle)

                If Not IsNumeric(Odom_In) And Not IsNumeric(Odom_Out) Then
                    Return 0
                End If
                If Not IsNumeric(Odom_In) Then
                    Return Odom_Out
                End If
                If Not IsNumeric(Odom_Out) Then
                    Return Odom_In
                End If

                ' Both values are numeric here, so the larger one wins: in 45210 and out 45388
                ' return 45388. The text is converted to Integer by the Return itself, so a value
                ' outside Integer range throws inside the Try and gives 0.
                If Val(Odom_In) >= Val(Odom_Out) Then
                    Return Odom_In
                End If

                If Val(Odom_In) < Val(Odom_Out) Then
                    Return Odom_Out
                End If
            Catch
                Return 0
            End Try
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Adds one print request; DateTimeStamp comes from the database's NOW(), which is what
    ''' GetCloudPrint filters on. The ? markers bind by position, in the order of the AddWithValue
    ''' calls.
    ''' </summary>
    Public Overrides Sub InsertCloudPrint(CloudPrint As CloudPrintItem)
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO  BOT_LSP_AutoPrint (PrintType, VehicleID, CurrentMiles, SelectedInterval, ComputerName, StickerData, DateTimeStamp)"
        SQL &= " VALUES (?, ?, ?, ?, ?, ?, now())"

        Dim Command As New OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@PrintType", CloudPrint.PrintType)
        Command.Parameters.AddWithValue("@VehicleID", CloudPrint.VehicleID)
        Command.Parameters.AddWithValue("@CurrentMiles", CloudPrint.CurrentMiles)
        Command.Parameters.AddWithValue("@SelectedInterval", CloudPrint.SelectedInterval)
        Command.Parameters.AddWithValue("@ComputerName", CloudPrint.ComputerName)
        Command.Parameters.AddWithValue("@StickerData", CloudPrint.StickerData)

        _DatabaseConnection.Execute(Command)
    End Sub

    ''' <summary>
    ''' Finds the vehicle's owner through Vehicle.Cust_Id and loads that customer through
    ''' GetCustomer. Returns Nothing for a Nothing vehicle or when no customer row matches; a
    ''' non-numeric VehicleID throws through SqlNumber.
    ''' </summary>
    Public Overrides Function GetCustomerFromVehicle(Vehicle As VehicleItem) As CustomerItem
        Dim Result As CustomerItem = Nothing

        If Vehicle IsNot Nothing Then
            Dim SQL As String = String.Empty
            SQL &= "              SELECT        TOP  1  Customers.Cust_ID AS CustomerID"
            SQL &= "              FROM             Customers INNER JOIN"
            SQL &= "                                        Vehicle ON  Customers.Cust_Id =  Vehicle.Cust_Id"
            SQL &= "              WHERE Vehicle.Vehicle_ID = {0}"
            SQL = String.Format(SQL, SqlNumber(Vehicle.VehicleID))

            Dim CustomerID As String = _DatabaseConnection.Scalar(SQL)
            If CustomerID IsNot Nothing AndAlso IsNumeric(CustomerID) Then
                Result = GetCustomer(New CustomerItem(CustomerID))
            End If
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Deletes by vehicle and exact text, since recommendations carry no ID here, so every
    ''' recommendation for that vehicle with the same text is removed at once. Without a numeric
    ''' VehicleID nothing is deleted.
    ''' </summary>
    Public Overrides Sub DeleteRecommendation(Recommendation As RecommendationItem)
        If Recommendation.Vehicle IsNot Nothing AndAlso IsNumeric(Recommendation.Vehicle.VehicleID) Then
            _DatabaseConnection.Execute(String.Format("DELETE FROM Recommendations WHERE Vehicle_ID = {0} AND RecommendText = '{1}' ", Recommendation.Vehicle.VehicleID, Utilities.Parameter(Recommendation.RecommendText)))
        End If
    End Sub

    Public Overrides Function GetCannedJobs() As List(Of CannedJobItem)
        Return New List(Of CannedJobItem)
    End Function

    Public Overrides Function GetCannedJobs(WorkOrder As WorkOrderItem) As List(Of CannedJobItem)
        Return New List(Of CannedJobItem)
    End Function


    Public Overrides Sub DeleteAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)

    End Sub

    Public Overrides Function GetAdvancedSchedules() As List(Of AdvancedScheduleItem)
        Return New List(Of AdvancedScheduleItem)
    End Function

    Public Overrides Sub InsertAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)

    End Sub

    ''' <summary>
    ''' Returns the most recent saved sticker selection for the vehicle (DatePerformed descending),
    ''' or Nothing. VehicleID is quoted because that column is text. A row saved before the OilType
    ''' column existed holds Null there and is described as "Custom Interval".
    ''' </summary>
    Public Overrides Function GetLubeStickerSelection(Vehicle As VehicleItem) As LubeStickerItem
        Dim Result As LubeStickerItem = Nothing
        If Vehicle IsNot Nothing Then
            If IsNumeric(Vehicle.VehicleID) Then
                Dim SQL As String = " SELECT TOP 1 * FROM BOT_LSP_Selection WHERE VehicleID = '{0}' ORDER BY DatePerformed DESC "
                SQL = String.Format(SQL, Vehicle.VehicleID)
                Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
                If DT.Rows.Count = 1 Then
                    Result = New LubeStickerItem()
                    Result.Interval.AddDays = DT.Rows(0)("AddDays")
                    Result.Interval.AddOdometer = DT.Rows(0)("AddOdom")
                    Result.Viscosity = Utilities.CheckDbNull(DT.Rows(0)("OilViscosity"), String.Empty)
                    Result.Interval.Description = Utilities.CheckDbNull(DT.Rows(0)("OilType"), "Custom Interval")

                End If
            End If
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Does nothing unless the sticker has a work order with a vehicle whose ID is numeric.
    ''' DatePerformed is set by NOW(), and GetLubeStickerSelection orders by that column to find the
    ''' newest row.
    ''' </summary>
    Public Overrides Sub InsertLubeStickerSelection(LubeSticker As LubeStickerItem)
        If LubeSticker.WorkOrder IsNot Nothing Then
            If LubeSticker.WorkOrder.Vehicle IsNot Nothing Then
                If IsNumeric(LubeSticker.WorkOrder.Vehicle.VehicleID) Then
                    Dim SQL As String = "INSERT INTO BOT_LSP_Selection (VehicleID, AddOdom, AddDays, OilViscosity, OilType, DatePerformed) VALUES (?, ?, ?, ?, ?, NOW())"
                    Dim Command As New OdbcCommand(SQL)
                    Command.Parameters.AddWithValue("@VehicleID", LubeSticker.WorkOrder.Vehicle.VehicleID)
                    Command.Parameters.AddWithValue("@AddOdom", LubeSticker.Interval.AddOdometer)
                    Command.Parameters.AddWithValue("@AddDays", LubeSticker.Interval.AddDays)
                    Command.Parameters.AddWithValue("@OilViscosity", LubeSticker.Viscosity)
                    Command.Parameters.AddWithValue("@OilType", LubeSticker.Interval.Description)
                    _DatabaseConnection.Execute(Command)
                End If
            End If
        End If
    End Sub

    Public Overrides Function GetAppointmentsCountByDate(StartDate As Date) As List(Of KeyValuePair(Of Date, Integer))
        Dim Result As New List(Of KeyValuePair(Of Date, Integer))()
        Dim SQL As String = String.Empty
        ' DATEDIFF from day 0 followed by DATEADD of the same count cuts each appointment back to
        ' midnight of its day, so an appointment at 14:30 counts toward that day at 00:00. Days
        ' with no appointments do not appear in the result.
        SQL &= "  SELECT DATEADD('d',  DATEDIFF('d', 0, Schedule.sched),0) AS AppointmentDate, COUNT(Schedule.sched) As AppointmentCount"
        SQL &= "  FROM Schedule"
        SQL &= "  WHERE DATEADD('d',  DATEDIFF('d', 0, Schedule.sched),0) >= #{0}#"
        SQL &= "  GROUP BY DATEADD('d',  DATEDIFF('d', 0, Schedule.sched),0)"
        SQL &= "  ORDER BY DATEADD('d',  DATEDIFF('d', 0, Schedule.sched),0) ASC"
        ' yyyy-MM-dd is written with literal dashes, so the literal does not depend on the current
        ' culture's date separator.
        SQL = String.Format(SQL, StartDate.ToString("yyyy-MM-dd"))
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each R As DataRow In DT.Rows
            Result.Add(New KeyValuePair(Of Date, Integer)(R("AppointmentDate"), R("AppointmentCount")))
        Next
        Return Result
    End Function

    Public Overrides Function GetCalendars() As List(Of KeyValuePair(Of String, String))
        Return New List(Of KeyValuePair(Of String, String))()
    End Function

    Public Overrides Sub UpdateAppointmentToConfirmed(Appointment As AppointmentItem)

    End Sub

    Public Overrides Function GetReportProFileNames() As ReportProFileNameItem

    End Function

    Public Overrides Function GetDatabaseConnectionSettings() As DatabaseConnectionSettings
        Dim DatabaseUN As String = "DATABASE_USER"
        Dim DatabasePW As String = "DATABASE_PASSWORD"
        Return New DatabaseConnectionSettings(DatabaseUN, DatabasePW)
    End Function

    Public Overrides Function GetWorkOrderSignature(WorkOrder As WorkOrderItem) As SignatureItem

    End Function

    Public Overrides Function GetCoupons(WorkOrder As WorkOrderItem) As List(Of CouponItem)

    End Function

    Public Overrides Function GetCoupons() As List(Of CouponItem)

    End Function

    Public Overrides Sub DeleteCoupon(Coupon As CouponItem)

    End Sub

    Public Overrides Sub InsertCoupon(Coupon As CouponItem)

    End Sub

    ''' <summary>
    ''' Combines open orders from Status with posted ones from History, dated by sched and
    ''' dateposted. UNION ALL keeps every row from both tables, and with no ORDER BY the order of
    ''' the rows is up to the database. A non-numeric customer ID throws through SqlNumber.
    ''' </summary>
    Public Overrides Function GetWorkOrders(Customer As CustomerItem) As List(Of WorkOrderItem)
        Dim SQL As String
        SQL = String.Empty
        SQL &= "          SELECT Status.lineno AS OrderID, Status.Recno AS OrderNumber, Status.type AS OrderType, "
        SQL &= "                      Status.cust_ID AS CustomerID,  Customers.firstname, Customers.lastname, Customers.company, "
        SQL &= "                      Status.vehicle_ID AS VehicleID, Vehicle.Year AS VehicleYear, Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel,  odom_in As OdometerIn, odom_out as OdometerOut, sched as OrderDate  "
        SQL &= "          FROM (Status LEFT JOIN Customers ON Status.cust_ID = Customers.cust_ID) LEFT JOIN Vehicle ON Status.vehicle_ID = Vehicle.Vehicle_ID "
        SQL &= "          WHERE Status.cust_ID = {0} "
        SQL &= " UNION ALL"
        SQL &= "          SELECT History.lineno AS OrderID, History.Recno AS OrderNumber, History.type AS OrderType, "
        SQL &= "                      History.cust_ID AS CustomerID,  Customers.firstname, Customers.lastname, Customers.company, "
        SQL &= "                      History.vehicle_ID AS VehicleID, Vehicle.Year AS VehicleYear, Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel,  odom_in As OdometerIn, odom_out as OdometerOut, dateposted as OrderDate"
        SQL &= "          FROM (History LEFT JOIN Customers ON History.cust_ID = Customers.cust_ID) LEFT JOIN Vehicle ON History.vehicle_ID = Vehicle.Vehicle_ID "
        SQL &= "          WHERE History.cust_ID =  {0}   "
        SQL = String.Format(SQL, SqlNumber(Customer.CustomerID))

        Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

    ''' <summary>
    ''' Substring search: the text may appear anywhere in the order number, the line number (both
    ''' turned to text with CSTR), the last name or the company, in either Status or History.
    ''' Searching "104" finds order 1042 and a company named "Shop 104".
    ''' </summary>
    Public Overrides Function GetWorkOrders(SearchText As String) As List(Of WorkOrderItem)
        Dim SQL As String
        SQL = String.Empty
        SQL &= "          SELECT Status.lineno AS OrderID, Status.Recno AS OrderNumber, Status.type AS OrderType, "
        SQL &= "                      Status.cust_ID AS CustomerID,  Customers.firstname, Customers.lastname, Customers.company, "
        SQL &= "                      Status.vehicle_ID AS VehicleID, Vehicle.Year AS VehicleYear, Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel,  odom_in As OdometerIn, odom_out as OdometerOut, sched as OrderDate  "
        SQL &= "          FROM (Status LEFT JOIN Customers ON Status.cust_ID = Customers.cust_ID) LEFT JOIN Vehicle ON Status.vehicle_ID = Vehicle.Vehicle_ID "
        SQL &= "          WHERE CSTR(Status.Recno) LIKE  '%{0}%' OR  CSTR(Status.lineno) LIKE  '%{0}%' OR Customers.lastname LIKE  '%{0}%' OR Customers.company LIKE  '%{0}%'  "
        SQL &= " UNION ALL"
        SQL &= "          SELECT History.lineno AS OrderID, History.Recno AS OrderNumber, History.type AS OrderType, "
        SQL &= "                      History.cust_ID AS CustomerID,  Customers.firstname, Customers.lastname, Customers.company, "
        SQL &= "                      History.vehicle_ID AS VehicleID, Vehicle.Year AS VehicleYear, Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel,  odom_in As OdometerIn, odom_out as OdometerOut, dateposted as OrderDate"
        SQL &= "          FROM (History LEFT JOIN Customers ON History.cust_ID = Customers.cust_ID) LEFT JOIN Vehicle ON History.vehicle_ID = Vehicle.Vehicle_ID "
        SQL &= "          WHERE CSTR(History.Recno) LIKE  '%{0}%' OR  CSTR(History.lineno) LIKE  '%{0}%' OR Customers.lastname LIKE  '%{0}%' OR Customers.company LIKE  '%{0}%'  "
        SQL = String.Format(SQL, Utilities.Parameter(SearchText))

        Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

    ''' <summary>
    ''' Maps rows from GetWorkOrders in the same way as GetWorkOrder maps its single row: any type
    ''' other than EST or RO becomes Invoice, and Customer and Vehicle are attached only for
    ''' non-Null IDs above zero.
    ''' </summary>
    Private Function ParseWorkOrdersDataTable(Results As DataTable) As List(Of WorkOrderItem)
        Dim FinalResults As New List(Of WorkOrderItem)()
        For Each R As DataRow In Results.Rows
            Dim Result As New WorkOrderItem()
            Result.WorkOrderID = R("OrderID")
            Result.WorkOrderNumber = R("OrderNumber")
            Result.OdometerIn = R("OdometerIn")
            Result.OdometerOut = R("OdometerOut")
            Result.OrderDate = R("OrderDate")
            Select Case R("OrderType")
                Case "EST"
                    Result.WorkOrderType = WorkOrderItem.OrderType.Estimate
                Case "RO"
                    Result.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                Case Else
                    Result.WorkOrderType = WorkOrderItem.OrderType.Invoice
            End Select

            If Not IsDBNull(R("CustomerID")) AndAlso R("CustomerID") > 0 Then
                Dim Customer As New CustomerItem()
                Customer.CustomerID = R("CustomerID")
                Customer.Company = Utilities.CheckDbNull(R("company"), String.Empty)
                Customer.FirstName = Utilities.CheckDbNull(R("firstname"), String.Empty)
                Customer.LastName = Utilities.CheckDbNull(R("lastname"), String.Empty)
                Result.Customer = Customer
            End If

            If Not IsDBNull(R("VehicleID")) AndAlso R("VehicleID") > 0 Then
                Dim Vehicle As New VehicleItem()
                Vehicle.VehicleID = R("VehicleID")
                Vehicle.Year = Utilities.CheckDbNull(R("VehicleYear"), String.Empty)
                Vehicle.Make = Utilities.CheckDbNull(R("VehicleMake"), String.Empty)
                Vehicle.Model = Utilities.CheckDbNull(R("VehicleModel"), String.Empty)
                Result.Vehicle = Vehicle
            End If

            FinalResults.Add(Result)
        Next

        Return FinalResults
    End Function


    Public Overrides Sub UpdateWorkOrderOdometer(WorkOrder As WorkOrderItem)

    End Sub

    Public Overrides Function GetInspectionTemplates() As List(Of InspectionItem)

    End Function

    Public Overrides Function GetInspectionTemplatePublishData(MPIHeaderID As String) As DataTable

    End Function

    Public Overrides Sub DeleteInspectionTemplate(MPIHeaderID As String)

    End Sub

    Public Overrides Function InsertInspectionTemplate(ReportTitle As String) As Integer

    End Function

    Public Overrides Function GetInspectionTemplateDetails(MPIHeaderID As String) As List(Of InspectionGroupItem)

    End Function

    Public Overrides Sub DeleteInspectionTemplateGroup(Group As InspectionGroupItem)

    End Sub

    Public Overrides Sub DeleteInspectionTemplateGroupPoint(Point As InspectionPointItem)

    End Sub

    Public Overrides Function InsertInspectionTemplateGroup(Group As InspectionGroupItem) As String

    End Function

    Public Overrides Sub InsertInspectionTemplateGroupPoint(Point As InspectionPointItem)

    End Sub

    Public Overrides Sub UpdateInspectionTemplateGroup(Group As InspectionGroupItem)

    End Sub

    Public Overrides Sub UpdateInspectionTemplateGroupPoint(Point As InspectionPointItem, OldMPIGroupID As String)

    End Sub

    Public Overrides Sub UpdateInspectionTemplate(Inspection As InspectionItem)

    End Sub

    Public Overrides Function GetInspectionPoints() As List(Of InspectionPointItem)

    End Function

    Public Overrides Sub DeleteInspectionPointCannedItem(CannedItem As InspectionCannedItem)

    End Sub

    Public Overrides Sub DeleteInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)

    End Sub

    Public Overrides Function GetInspectionPointCannedItems(MPIPointID As Integer) As List(Of InspectionCannedItem)

    End Function

    Public Overrides Function GetInspectionPointCannedJobs(MPIPointID As Integer) As List(Of CannedJobItem)

    End Function

    Public Overrides Function GetInspectionPointDetails(MPIPointID As Integer) As InspectionPointItem

    End Function

    Public Overrides Function InsertInspectionPointCannedItem(CannedItem As InspectionCannedItem) As Integer

    End Function

    Public Overrides Sub InsertInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)

    End Sub

    Public Overrides Function DeleteInspectionPoint(MPIPointID As Integer) As Boolean

    End Function

    Public Overrides Sub UpdateInspectionPoint(Point As InspectionPointItem)

    End Sub

    Public Overrides Function InsertInspectionPoint(Point As InspectionPointItem) As Integer

    End Function

    Public Overrides Sub UpdateCustomer(Customer As CustomerItem)

    End Sub

    Public Overrides Function GetWelcomeStationPopularJobs() As List(Of CannedJobItem)

    End Function

    Public Overrides Sub DeleteWelcomeStationPopularJob(CannedJob As CannedJobItem)

    End Sub

    Public Overrides Sub DeleteWelcomeStationUpsell(Upsell As UpsellItem)

    End Sub

    Public Overrides Function GetWelcomeStationUpsells() As List(Of UpsellItem)

    End Function

    Public Overrides Sub InsertWelcomeStationPopularJob(CannedJob As CannedJobItem)

    End Sub

    Public Overrides Sub InsertWelcomeStationUpsell(Upsell As UpsellItem)

    End Sub

    Public Overrides Function GetInspectionDetails(MPIID As Integer) As List(Of InspectionPointItem)

    End Function

    Public Overrides Function GetInspectionHeader(MPIID As Integer) As InspectionItem

    End Function

    Public Overrides Function GetInspectionHeaders() As List(Of InspectionItem)

    End Function

    Public Overrides Function GetInspectionImages(MPIID As Integer) As List(Of ImageItem)

    End Function

    Public Overrides Function GetInspectionDetailsForUpload(MPIID As Integer) As DataTable

    End Function

    Public Overrides Function GetInspectionHeaderForUpload(MPIID As Integer) As DataTable

    End Function

    Public Overrides Function InsertInspectionToWorkOrder(MPIID As Integer, URL As String) As Boolean

    End Function

    Public Overrides Sub UpdateInspectionHeader(Inspection As InspectionItem)

    End Sub

    Public Overrides Function GetInspectionScoreCard(MPIID As Integer) As ScoreCardItem

    End Function

    Public Overrides Sub UpdateInspectionDetail(Point As InspectionPointItem)

    End Sub

    Public Overrides Sub DeleteInspectionDetailRecommendation(Point As InspectionPointItem)

    End Sub

    Public Overrides Function InsertInspectionDetailRecommendation(Point As InspectionPointItem, Recommendation As RecommendationItem) As RecommendationItem

    End Function

    Public Overrides Function IsFeatureAvailable() As IFeatureSet
        ' A new feature set object is built on each call; it holds no state, so every call gives
        ' the same answers.
        Return New FeatureSetMitchell59()

    End Function

    Public Overrides Function GetMobileConfigInfo() As MobileConfigItem

    End Function

    Public Overrides Function CreateDatabaseConnection() As String

        ' Lets the user pick one of the machine's ODBC data sources and returns what the dialog
        ' gives back as the connection choice.
        Return Dialogs.ShowListSelectDialog("Select the Shop Management ODBC Connection", Utilities.GetODBCs())

    End Function

    ''' <summary>
    ''' For each of four ini names found under the Windows folder, writes a CLIENTDATA button entry
    ''' for bot_launcher.exe and copies the launcher into that ini's WorkstationDirectory when both
    ''' the directory and the launcher exist. Missing ini files are skipped, so the remaining names
    ''' are still processed.
    ''' </summary>
    Public Overrides Sub PerformPostInstallSteps(InstallationInfo As InstallationInfoItem)
        Dim SystemRootPath As String = Utilities.FormatPath(System.Environment.GetEnvironmentVariable("SystemRoot"))
        Dim IniFiles As List(Of String) = New String() {"sksm20.ini", "sksm10.ini", "series20.ini", "series10.ini"}.ToList()
        For Each sIniFileName In IniFiles
            Dim IniFileAndPath As String = SystemRootPath & sIniFileName
            If IO.File.Exists(IniFileAndPath) Then
                INIHelper.Write(IniFileAndPath, "CLIENTDATA", "button1", "bot_launcher.exe, Pro Pack")
                Dim sWorkstationPath As String = Utilities.FormatPath(INIHelper.Read(IniFileAndPath, "Paths", "WorkstationDirectory", ""))

                If IO.Directory.Exists(sWorkstationPath) Then
                    If IO.File.Exists(Utilities.AppPath() & "bot_launcher.exe") Then
                        ' A launcher already in the target is replaced, so the loop goes on to
                        ' any ini files left.
                        IO.File.Copy(Utilities.AppPath() & "bot_launcher.exe", sWorkstationPath & "bot_launcher.exe", True)
                    End If

                End If
            End If
        Next

    End Sub

    Friend Overrides Sub PerformPhoneHomeWeekly()

    End Sub

    Public Overrides Function GetCloudPrint(LastDate As Date, ComputerName As String) As List(Of CloudPrintItem)
        Dim Result As New List(Of CloudPrintItem)
        Dim SQL As String = "SELECT * FROM BOT_LSP_AutoPrint WHERE DateTimeStamp > #{0}# AND UCASE(ComputerName) = '{1}' ORDER BY DateTimeStamp DESC"
        SQL = String.Format(SQL, LastDate.ToString("yyyy-MM-dd HH:mm:ss"), Utilities.Parameter(ComputerName.ToUpper()))
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each R As DataRow In DT.Rows
            Dim Item As New CloudPrintItem()
            Item.PrintType = R("PrintType")
            Item.VehicleID = R("VehicleID")
            Item.CurrentMiles = R("CurrentMiles")
            Item.SelectedInterval = R("SelectedInterval")
            Item.ComputerName = R("ComputerName")
            Item.DateTimeStamp = R("DateTimeStamp")
            Item.StickerData = Utilities.CheckDbNull(R("StickerData"), String.Empty)
            Result.Add(Item)
        Next
        Return Result
    End Function


    Public Overrides Function GetReviews() As List(Of ReviewItem)
        Return New List(Of ReviewItem)()

    End Function

    Public Overrides Sub InsertReviewDetail(ReviewDetail As ReviewItem.ReviewDetailItem)

    End Sub

    Public Overrides Sub InsertOrUpdateReviewSummary(Review As ReviewItem)

    End Sub

    Public Overrides Sub InsertTextMessageQueueReviewRequests()

    End Sub

    Public Overrides Sub UpdateTextMessageQueueItem(Queue As TextMessageQueueItem)

    End Sub

    Public Overrides Function GetTextMessageQueueItems() As List(Of TextMessageQueueItem)
        Return New List(Of TextMessageQueueItem)()
    End Function

    Public Overrides Function GetStatusTrackerWorkOrders() As List(Of WorkOrderItem)

    End Function

    Public Overrides Function InsertTextMessageQueueItem(Queue As TextMessageQueueItem) As TextMessageQueueItem

    End Function

    Friend Overrides Sub PerformPhoneHomeDaily()

    End Sub

    ''' <summary>
    ''' Answers each feature question with a fixed value and keeps no state; changing a feature for
    ''' this class means changing the value its getter returns.
    ''' </summary>
    Private Class FeatureSetMitchell59
        Implements IFeatureSet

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

        Public ReadOnly Property MessageManagerDisplayPhoneLabels As Boolean Implements IFeatureSet.MessageManagerDisplayPhoneLabels
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property MessageManagerIndividualChat As Boolean Implements IFeatureSet.MessageManagerIndividualChat
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property MessageManagerQuickMessage As Boolean Implements IFeatureSet.MessageManagerQuickMessage
            Get
                Return True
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

        Public ReadOnly Property WelcomeStation As Boolean Implements IFeatureSet.WelcomeStation
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ReportProCategoryTools As Boolean Implements IFeatureSet.ReportProCategoryTools
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProCustomCommisionReport As Boolean Implements IFeatureSet.ReportProCustomCommisionReport
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ReportProGoodyearTools As Boolean Implements IFeatureSet.ReportProGoodyearTools
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProInspectionPublish As Boolean Implements IFeatureSet.ReportProInspectionPublish
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ReportProInspectionReportCard As Boolean Implements IFeatureSet.ReportProInspectionReportCard
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ReportProInspectionScoreCard As Boolean Implements IFeatureSet.ReportProInspectionScoreCard
            Get
                Return False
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
                Return True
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

        Public ReadOnly Property MessageManagerStatusTracker As Boolean Implements IFeatureSet.MessageManagerStatusTracker
            Get
                Return False
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Reads and writes 32-bit counter slots in a lastused.dat file whose folder comes from the
    ''' host program's ini file. Each Field constant is a slot index, and slot n sits at byte offset
    ''' n * 4, so FieldScheduleID (11) occupies bytes 44 to 47. Every read or write reopens the
    ''' whole file, so nothing is cached between calls.
    ''' </summary>
    Private Class LastUsedHelper
        Private Const FieldCustomerID As Short = 0
        Private Const FieldVehicleID As Short = 1
        Private Const FieldOrderID As Short = 2
        Private Const FieldLineItemID As Short = 3
        Private Const FieldPartID As Short = 6
        Private Const FieldCannedJobID As Short = 10
        Private Const FieldScheduleID As Short = 11
        Private Const FieldPaymentID As Short = 12
        Private Const FieldPackageID As Short = 18

        ''' <summary>
        ''' Set once by the constructor. It stays empty when no ini file or no lastused.dat is
        ''' found, and the file reads and writes then fail when they open the path.
        ''' </summary>
        Private _LastUsedFileAndPath As String = String.Empty

        Public Sub New()
            _LastUsedFileAndPath = GetLastUsedPath()
        End Sub

        Public Function ReadCustomerID() As String
            Return LastUsedRead(FieldCustomerID)
        End Function

        Public Sub WriteCustomerID(sNewValue As String)
            LastUsedWrite(FieldCustomerID, sNewValue)
        End Sub

        Public Function ReadVehicleID() As String
            Return LastUsedRead(FieldVehicleID)
        End Function

        Public Sub WriteVehicleID(sNewValue As String)
            LastUsedWrite(FieldVehicleID, sNewValue)
        End Sub

        Public Function ReadScheduleID() As String
            Return LastUsedRead(FieldScheduleID)
        End Function

        Public Sub WriteScheduleID(sNewValue As String)
            LastUsedWrite(FieldScheduleID, sNewValue)
        End Sub

        Public Function ReadLineItemID() As String
            Return LastUsedRead(FieldLineItemID)
        End Function

        Public Sub WriteLineItemID(sNewValue As String)
            LastUsedWrite(FieldLineItemID, sNewValue)
        End Sub

        Public Function ReadOrderID() As String
            Return LastUsedRead(FieldOrderID)
        End Function

        Public Sub WriteOrderID(sNewValue As String)
            LastUsedWrite(FieldOrderID, sNewValue)
        End Sub

        Public Function ReadPaymentID() As String
            Return LastUsedRead(FieldPaymentID)
        End Function

        Public Sub WritePaymentID(sNewValue As String)
            LastUsedWrite(FieldPaymentID, sNewValue)
        End Sub

        Public Function ReadCannedJobID() As String
            Return LastUsedRead(FieldCannedJobID)
        End Function

        Public Sub WriteCannedJobID(sNewValue As String)
            LastUsedWrite(FieldCannedJobID, sNewValue)
        End Sub

        Public Function ReadPartID() As String
            Return LastUsedRead(FieldPartID)
        End Function

        Public Sub WritePartID(sNewValue As String)
            LastUsedWrite(FieldPartID, sNewValue)
        End Sub

        Public Function ReadPackageID() As String
            Return LastUsedRead(FieldPackageID)
        End Function

        Public Sub WritePackageID(sNewValue As String)
            LastUsedWrite(FieldPackageID, sNewValue)
        End Sub

        'Function converts an long into a binary string
        Private Function ConvertLongToBinary(long_value As Long, iLength As Short) As String
            Dim long_string As String = long_value.ToString("X")
            long_string = New String("0"c, 16 - long_string.Length) & long_string
            Dim bin_string As String = ""
            For i = 0 To 15
                Dim num As Integer = Integer.Parse(long_string.Substring(i, 1), System.Globalization.NumberStyles.HexNumber)
                Dim mask As Integer = &H8
                Dim part_string As String = ""
                For j = 0 To 3
                    If (num And mask) = 0 Then
                        part_string &= "0"
                    Else
                        part_string &= "1"
                    End If

                    mask \= 2
                Next
                bin_string &= part_string
            Next
            ' Taking the rightmost characters keeps the low-order bits, which is why callers pass
            ' 8 for one byte and 32 for one slot.
            bin_string = bin_string.Substring(bin_string.Length - iLength, iLength)
            Return bin_string
        End Function

        'function convers a binary string into a long variable
        Private Function ConvertBinaryToLong(bin_value As String) As String
            Dim temp_int As Double = 0
            Dim bin_length As Integer = Len(bin_value)
            Dim the_value As Integer = 0
            For var = 1 To bin_length
                the_value = Val(Mid(bin_value, bin_length, 1))
                bin_length = bin_length - 1
                If the_value <> "0" Then
                    temp_int = temp_int + 2 ^ (var - 1)
                End If
            Next
            Return temp_int
        End Function

        ''' <summary>
        ''' Splits the file into 4-byte slots. Each byte's bits are placed in front of those already
        ''' collected, so the first byte of a slot ends up lowest and the value is read
        ''' little-endian: bytes 2A 01 00 00 give 298. An iType beyond the last slot throws
        ''' IndexOutOfRangeException.
        ''' </summary>
        Public Function LastUsedRead(iType As Short) As String

            Dim handle As New IO.FileStream(_LastUsedFileAndPath, IO.FileMode.Open, IO.FileAccess.Read)
            Dim MyByteArray(CInt(handle.Length - 1)) As Byte
            handle.Read(MyByteArray, 0, MyByteArray.Length)
            handle.Close()
            handle.Dispose()
            Dim sValues(CInt(MyByteArray.Length / 4 - 1)) As String
            Dim i, j, ii As Short
            For i = 0 To MyByteArray.Length - 1
                sValues(ii) = ConvertLongToBinary(MyByteArray(i), 8) & sValues(ii)
                j = j + 1
                If j = 4 Then
                    j = 0
                    ii = ii + 1
                End If
            Next
            Return ConvertBinaryToLong(sValues(iType))
        End Function

        ''' <summary>
        ''' Rewrites one 4-byte slot and leaves every other byte of the file as it was read. The
        ''' value is cut to 32 bits and split so that the lowest 8 bits land at offset sID * 4,
        ''' matching the order LastUsedRead uses. Writing 5121 (hex 1401) to the schedule slot puts
        ''' 01 14 00 00 at bytes 44 to 47.
        ''' </summary>
        Public Sub LastUsedWrite(sID As String, sNewValue As String)
            Dim handle As New IO.FileStream(_LastUsedFileAndPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            Dim MyByteArray(CInt(handle.Length - 1)) As Byte
            handle.Read(MyByteArray, 0, MyByteArray.Length)
            handle.Close()
            handle.Dispose()
            ' sNewValue is converted to Long implicitly here, so text that is not a number throws
            ' before the file is touched.
            sNewValue = ConvertLongToBinary(sNewValue, 32)
            sNewValue = New String("0"c, 32 - sNewValue.Length) & sNewValue
            Dim i As Short
            For i = 0 To 3
                ' i = 0 takes the last 8 characters (the lowest byte), and i = 3 takes the first 8
                ' (the highest).
                Dim sStrings As String = sNewValue.Substring(32 - ((i + 1) * 8), 8)
                MyByteArray((sID * 4) + i) = ConvertBinaryToLong(sStrings)
            Next
            ' Truncate empties the file, and the full array read earlier is written back, so the
            ' file keeps its length with only the one slot changed.
            handle = New IO.FileStream(_LastUsedFileAndPath, IO.FileMode.Truncate, IO.FileAccess.Write, IO.FileShare.ReadWrite)
            handle.Write(MyByteArray, 0, MyByteArray.Length)
            handle.Close()
            handle.Dispose()
        End Sub

        ''' <summary>
        ''' Uses the first of four ini names that exists under the Windows folder, in the order
        ''' shown, reads HostDirectory from its Paths section and appends mdb\lastused.dat. Returns
        ''' an empty string when no ini exists or the .dat file is missing there.
        ''' </summary>
        Private Function GetLastUsedPath() As String

            Dim sReturn As String = String.Empty
            Dim SystemRootPath As String = Utilities.FormatPath(System.Environment.GetEnvironmentVariable("SystemRoot"))
            Dim IniFileAndPath As String = String.Empty
            If IO.File.Exists(SystemRootPath & "sksm20.ini") Then
                IniFileAndPath = SystemRootPath & "sksm20.ini"
            ElseIf IO.File.Exists(SystemRootPath & "sksm10.ini") Then
                IniFileAndPath = SystemRootPath & "sksm10.ini"
            ElseIf IO.File.Exists(SystemRootPath & "series20.ini") Then
                IniFileAndPath = SystemRootPath & "series20.ini"
            ElseIf IO.File.Exists(SystemRootPath & "series10.ini") Then
                IniFileAndPath = SystemRootPath & "series10.ini"
            End If

            If IniFileAndPath <> String.Empty Then
                Dim sLastUsedFileAndPath = Utilities.FormatPath(INIHelper.Read(IniFileAndPath, "Paths", "HostDirectory")) & "mdb\lastused.dat"
                If IO.File.Exists(sLastUsedFileAndPath) Then
                    sReturn = sLastUsedFileAndPath
                End If

            End If

            Return sReturn
        End Function

    End Class


End Class
