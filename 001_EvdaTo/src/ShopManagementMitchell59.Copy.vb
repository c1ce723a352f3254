' Maps one shop database, reached over ODBC, onto the shared shop-management base class. It reads
' customer, vehicle, schedule, status, history and recommendation tables into the item objects the
' rest of the program uses. It writes appointments, recommendations, text messages, settings and
' sticker selections back. CheckDatabaseTables must run before any method that touches the BOT_
' tables, because it creates them, seeds their defaults and applies the version step that adds
' OilType. Most queries format values straight into SQL text with #date# literals, while inserts
' of free text use positional ODBC parameters. Two methods read the open order screen of the
' running shop program through window handles, and a nested helper keeps the next schedule key in
' a binary counter file found through an ini file in the Windows folder.
Imports System.Data.Common
Imports System.Data.Odbc
Imports System.IO
Imports DevComponents.DotNetBar

''' <summary>
''' All database work goes through the inherited _DatabaseConnection. The class holds no fields of
''' its own; helper objects such as LastUsedHelper are created per call.
''' </summary>
Class ShopManagementMitchell59
    Inherits EvdaTo.ShopManagement

#Region "Dummy Methods"

    ''' <summary>
    ''' Each table is created only when GetTables does not list it, so on a database that is already
    ''' set up this method does no table work beyond the version check at the end. Seeding (the
    ''' welcome message, default templates, holiday blackouts) happens only in the same pass that
    ''' creates the table, so seeded rows deleted later are not put back.
    ''' </summary>
    Public Overrides Sub CheckDatabaseTables()

        Dim Tables As List(Of String) = _DatabaseConnection.GetTables(False)

        If Not Tables.Contains("SharedSettings") Then
            ' SharedSettings holds the key/value pairs that GetSettings reads and
            ' InsertOrUpdateSetting writes, so keys and values are limited to 255 characters.
            _DatabaseConnection.Execute("CREATE TABLE SharedSettings([Key] text(255), [Value] text(255), [timestamp] datetime)")
        End If

        If Not Tables.Contains("BOT_Text_Transaction") Then

            Dim SQL As String = String.Empty
            SQL += " create table BOT_Text_Transaction ("
            SQL += " PhoneNum text(20), "
            SQL += " TextMessage memo, "
            SQL += " TimeSent datetime, "
            SQL += " Direction text(20), "
            SQL += " CustID number,"
            SQL += " 	MsgGuid text (255) ,"
            SQL += " 	CustName text (255) "
            SQL += " )"

            ' Each row holds one part of at most 160 characters, because
            ' InsertTextMessageTransaction splits longer messages before storing them.
            _DatabaseConnection.Execute(SQL)

            'insert the welcome to Message Manager Pro Message
            Dim WelcomeTextMessage As New TextMessageItem("5555550100", "[RalroVex] Welcome to Message Manage Pro!", Date.Now, Nothing, TextMessageItem.MessageDirection.Inbound, String.Empty, String.Empty)
            ' The welcome row goes through InsertTextMessageTransaction, so it gets the same
            ' column mapping and 160-character split as a real message. It is stored as inbound,
            ' with an empty guid and an empty contact name.
            Me.InsertTextMessageTransaction(WelcomeTextMessage)

        End If

        ' InsertTeamChat writes into this table and leaves ImageUnique and IsDeleted unset.
        If Not Tables.Contains("BOT_Mobile_TeamChat") Then

            Dim SQL As String = String.Empty
            SQL += "  CREATE TABLE  BOT_Mobile_TeamChat("
            SQL += " 	TeamChatID autoincrement,"
            SQL += " 	SentFromUserID number,"
            SQL += " 	SentToUserID number,"
            SQL += " 	MessageText memo,"
            SQL += " 	ImageUnique guid,"
            SQL += " 	DateTimeStamp datetime,"
            SQL += " 	IsDeleted bit"
            SQL += " )"
            _DatabaseConnection.Execute(SQL)
        End If

        If Not Tables.Contains("BOT_Text_Template") Then

            Dim SQL As String = String.Empty
            SQL += " CREATE TABLE BOT_Text_Template ("
            SQL += " TemplateID AutoIncrement, "
            SQL += " TemplateName text(255), "
            SQL += " TemplateMessage text(255), "
            SQL += " TemplateShow int"
            SQL += " )"
            _DatabaseConnection.Execute(SQL)

            ' The default templates are created only directly after the template table itself, so
            ' an existing table that is empty stays empty.
            CreateTextMessageTemplateDefaults()
        End If

        If Not Tables.Contains("BOT_LSP_BlackOut") Then
            _DatabaseConnection.Execute("CREATE TABLE BOT_LSP_BlackOut(BlackOutID AutoIncrement, BlackOutDate date)")
            ' Each holiday becomes one row. The date is written as yyyy-MM-dd so the literal does
            ' not depend on the machine's regional date format.
            For Each dBlackOut As Date In Utilities.HolidayList()
                _DatabaseConnection.Execute(String.Format(" INSERT INTO BOT_LSP_BlackOut (BlackOutDate) VALUES ('{0}')", dBlackOut.ToString("yyyy-MM-dd")))
            Next
        End If

        ' InsertCloudPrint fills this table and GetCloudPrint reads it back, filtered by
        ' ComputerName and DateTimeStamp.
        If Not Tables.Contains("BOT_LSP_AutoPrint") Then
            Dim SQL As String = " CREATE TABLE BOT_LSP_AutoPrint ("
            SQL += " AutoPrintID autoincrement,"
            SQL += " PrintType int,"
            SQL += " VehicleID int,"
            SQL += " CurrentMiles int,"
            SQL += " SelectedInterval int,"
            SQL += " ComputerName text(50),"
            SQL += " DateTimeStamp datetime, "
            SQL += " StickerData memo "
            SQL += " )"

            _DatabaseConnection.Execute(SQL)
        End If

        If Not Tables.Contains("BOT_LSP_Selection") Then
            ' VehicleID is a text column here, not a number, which is why GetLubeStickerSelection
            ' quotes the ID in its WHERE clause.
            _DatabaseConnection.Execute("CREATE TABLE BOT_LSP_Selection(SelectionID autoincrement, VehicleID text(50), AddOdom number, AddDays number, DatePerformed datetime, OilViscosity text(50))")
        End If

        If Not Tables.Contains("BOT_Report_Coupons") Then
            _DatabaseConnection.Execute("CREATE TABLE BOT_Report_Coupons (CouponID  AutoIncrement, CategoryID int, CouponTitle text(255), CouponDescription text(255), CouponDisclaimer text(255))")
        End If

        If Not Tables.Contains("BOT_DbVersion") Then
            ' A new version table starts at 1, so the upgrade block below also runs on the very
            ' first pass.
            _DatabaseConnection.Execute("CREATE TABLE  BOT_DbVersion (VersionNumber int )")
            _DatabaseConnection.Execute("INSERT INTO  BOT_DbVersion (VersionNumber) VALUES (1)")
        End If

        ' Version steps run in order: each block tests one number, applies its change, then stores
        ' the next number. A database at version 1 reaches 2 here, and later runs skip the block.
        ' A new step must follow this one and test for 2.
        Dim DbVersion As Integer = GetBotDbVersion()


        If DbVersion = 1 Then
            ' GetLubeStickerSelection reads OilType and InsertLubeStickerSelection writes it, so
            ' both depend on this step having run.
            _DatabaseConnection.Execute("ALTER TABLE BOT_LSP_SELECTION Add COLUMN OilType text(255) ")
            DbVersion += 1
            UpdateBotDbVersion(DbVersion)
        End If

    End Sub

    Public Overrides Sub UpdateBotDbVersion(Version As Integer)

        ' There is no WHERE clause, so every row in the version table gets the number;
        ' CheckDatabaseTables creates the table with a single row.
        _DatabaseConnection.Execute("UPDATE  BOT_DbVersion SET VersionNumber = " & Version)

    End Sub

    Public Overrides Function GetBotDbVersion() As Integer

        ' The first row's number, converted with CInt, decides whether the upgrade block in
        ' CheckDatabaseTables runs.
        Return CInt(_DatabaseConnection.Scalar("SELECT TOP 1 VersionNumber FROM BOT_DbVersion"))

    End Function

    Public Overrides Sub DeleteTextMessageTemplate(TemplateID As String)
        ' Val turns the text ID into a number. Text such as "abc" becomes 0 and matches only a
        ' template with ID 0, while "12x" becomes 12.
        Dim SQL As String = "DELETE FROM BOT_Text_Template WHERE TemplateID = " & Val(TemplateID)
        _DatabaseConnection.Execute(SQL)
    End Sub


#End Region

#Region "Get Methods"

    ''' <summary>
    ''' Both GetAppointments overloads with a query feed this parser. Their SELECT lists must keep
    ''' the aliases read here (AppointmentID, AppointmentDate, estlaborhours, CustName, VehicleYear
    ''' and the others).
    ''' </summary>
    Private Function ParseAppointmentsDataTable(ByVal Results As DataTable) As List(Of AppointmentItem)

        Dim oReturn As New List(Of AppointmentItem)

        For Each dRow As DataRow In Results.Rows
            Dim oItem As New AppointmentItem
            oItem.AppointmentID = dRow.Item("AppointmentID")
            oItem.AppointmentDate = dRow.Item("AppointmentDate")

            ' Null or non-numeric labor hours become 0 instead of failing the assignment. For
            ' example, a null gives 0 and "1.5" gives 1.5.
            oItem.Hours = IIf(IsNumeric(Utilities.CheckDbNull(dRow.Item("estlaborhours").ToString, String.Empty)), dRow.Item("estlaborhours"), 0)

            oItem.Note = Utilities.CheckDbNull(dRow.Item("notes"), String.Empty)
            oItem.Category = Utilities.CheckDbNull(dRow.Item("category"), String.Empty)

            Dim oCustomer As New CustomerItem
            ' A numeric customer ID fills the name fields from the Customers row. Otherwise only
            ' the schedule row's free-text CustName is kept, and it is placed in Company.
            If IsNumeric(Utilities.CheckDbNull(dRow.Item("CustomerID"), String.Empty)) Then
                oCustomer.CustomerID = dRow.Item("CustomerID")
                oCustomer.Company = Utilities.CheckDbNull(dRow.Item("Company"), String.Empty)
                oCustomer.FirstName = Utilities.CheckDbNull(dRow.Item("FirstName"), String.Empty)
                oCustomer.LastName = Utilities.CheckDbNull(dRow.Item("LastName"), String.Empty)
            Else
                oCustomer.Company = Utilities.CheckDbNull(dRow.Item("CustName"), String.Empty)
            End If
            oItem.Customer = oCustomer

            ' The vehicle arrives through LEFT JOINs from Status and Vehicle, so an appointment
            ' with no linked order has a null VehicleID and gets no VehicleItem. Callers must
            ' allow Vehicle to be Nothing.
            If IsNumeric(Utilities.CheckDbNull(dRow.Item("VehicleID"), String.Empty)) Then
                Dim oVehicle As New VehicleItem
                oVehicle.VehicleID = dRow.Item("VehicleID")
                oVehicle.Year = Utilities.CheckDbNull(dRow.Item("VehicleYear"), String.Empty)
                oVehicle.Make = Utilities.CheckDbNull(dRow.Item("VehicleMake"), String.Empty)
                oVehicle.Model = Utilities.CheckDbNull(dRow.Item("VehicleModel"), String.Empty)
                oItem.Vehicle = oVehicle
            End If

            oReturn.Add(oItem)
        Next

        Return oReturn

    End Function

    ''' <summary>
    ''' Using 1970-01-01 as the lower bound makes the dated overload return every later appointment
    ''' for the customer, oldest first.
    ''' </summary>
    Public Overrides Function GetAppointments(Customer As CustomerItem) As System.Collections.Generic.List(Of AppointmentItem)

        'return All Appointments      
        Return Me.GetAppointments(Customer, New Date(1970, 1, 1))

    End Function

    Public Overrides Function GetAppointments(Customer As CustomerItem, StartDate As Date) As System.Collections.Generic.List(Of AppointmentItem)
        Dim Sql As String = String.Empty
        Sql += " SELECT Schedule.keyUnique AS AppointmentID, Schedule.sched AS AppointmentDate, Schedule.estlaborhours, Schedule.notes, Schedule.category, Customers.cust_ID AS CustomerID, Schedule.CustName, Customers.firstname, Customers.lastname, Customers.Company, Status.Vehicle_ID AS VehicleID, Vehicle.Year AS VehicleYear, Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel"
        Sql += " FROM Customers INNER JOIN ((Schedule LEFT JOIN Status ON Schedule.lineno = Status.lineno) LEFT JOIN Vehicle ON Status.vehicle_ID = Vehicle.Vehicle_ID) ON Customers.cust_ID = Schedule.nCustNo"
        ' The start date is exclusive (greater than), and there is no upper bound.
        Sql += " WHERE Customers.cust_ID = {0} AND Schedule.sched > {1} "
        Sql += " ORDER BY Schedule.sched;"
        ' Val turns a non-numeric customer ID into 0. The date literal means midnight, so for 3
        ' March 2024 it becomes #03/03/2024#, and appointments at any time later on that day still
        ' pass the greater-than test.
        Dim sCommand As String = String.Format(Sql, Val(Customer.CustomerID), "#" & StartDate.ToString("MM/dd/yyyy") & "# ")

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(sCommand)

        Return ParseAppointmentsDataTable(Results)

    End Function

    Public Overrides Function GetAppointments(StartDate As Date, EndDate As Date) As System.Collections.Generic.List(Of AppointmentItem)
        Dim Sql As String = String.Empty
        Sql += " SELECT Schedule.keyUnique AS AppointmentID, Schedule.sched AS AppointmentDate, Schedule.estlaborhours, Schedule.notes, Schedule.category, Customers.cust_ID AS CustomerID, Schedule.CustName, Customers.firstname, Customers.lastname, Customers.Company, Status.Vehicle_ID AS VehicleID, Vehicle.Year AS VehicleYear, Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel"
        Sql += " FROM Customers INNER JOIN ((Schedule LEFT JOIN Status ON Schedule.lineno = Status.lineno) LEFT JOIN Vehicle ON Status.vehicle_ID = Vehicle.Vehicle_ID) ON Customers.cust_ID = Schedule.nCustNo"
        ' Both ends are inclusive, and the times added below stretch the range over whole days. A
        ' StartDate of 1 May and an EndDate of 3 May become 05/01 00:00:00 through 05/03 23:59:59,
        ' which covers three full days.
        Sql += " WHERE (((Schedule.sched) Between #{0}# AND #{1}#))"
        Sql += " ORDER BY Schedule.sched;"

        Dim sCommand As String = String.Format(Sql, StartDate.ToString("MM/dd/yyyy") & " 00:00:00", EndDate.ToString("MM/dd/yyyy") & " 23:59:59")

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(sCommand)

        Return ParseAppointmentsDataTable(Results)

    End Function

    Public Overrides Function GetCategories() As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String))

        ' Only category rows with a code of zero or more are returned. The code becomes the key
        ' and the description becomes the value.
        Return _DatabaseConnection.FillKeyValuePairList("select [code] as categoryid, [description] from category WHERE [code] >= 0 ")

    End Function

    ''' <summary>
    ''' Returns Nothing when the ID is not numeric or when the lookup does not yield exactly one
    ''' row, so callers must check for Nothing.
    ''' </summary>
    Public Overrides Function GetCustomer(Customer As CustomerItem) As CustomerItem

        Dim oReturn As CustomerItem = Nothing
        If IsNumeric(Customer.CustomerID) Then

            Dim sSQL As String = String.Empty
            sSQL += " SELECT Customers.cust_ID, Customers.company, Customers.firstname, Customers.lastname, "
            sSQL += "             Customers.address, Customers.city, Customers.state, Customers.zip, "
            sSQL += "             Customers.EmailAddress"
            sSQL += " FROM Customers"
            sSQL += " WHERE Customers.cust_ID = {0}"

            ' The ID is formatted straight into the SQL; the IsNumeric check above keeps it a
            ' number.
            sSQL = String.Format(sSQL, Customer.CustomerID)

            Dim dt As DataTable = _DatabaseConnection.FillDataTable(sSQL)
            If dt.Rows.Count = 1 Then

                Dim dRow As DataRow = dt.Rows(0)

                oReturn = New CustomerItem
                oReturn.CustomerID = Customer.CustomerID

                oReturn.CustomerID = dRow.Item("cust_ID")
                oReturn.Company = Utilities.CheckDbNull(dRow.Item("company"), String.Empty)
                oReturn.FirstName = Utilities.CheckDbNull(dRow.Item("firstname"), String.Empty)
                oReturn.LastName = Utilities.CheckDbNull(dRow.Item("lastname"), String.Empty)
                oReturn.Address = Utilities.CheckDbNull(dRow.Item("address"), String.Empty)
                oReturn.City = Utilities.CheckDbNull(dRow.Item("city"), String.Empty)
                oReturn.State = Utilities.CheckDbNull(dRow.Item("state"), String.Empty)
                oReturn.Zip = Utilities.CheckDbNull(dRow.Item("zip"), String.Empty)
                oReturn.Email = Utilities.CheckDbNull(dRow.Item("EmailAddress"), String.Empty)
            End If
        End If
        Return oReturn

    End Function

    ''' <summary>
    ''' The caller's PhoneNumberItem is changed in place: after the call its number holds only
    ''' digits.
    ''' </summary>
    Public Overrides Function GetCustomersFromPhone(PhoneNumber As PhoneNumberItem, LimitToFirstFound As Boolean) As System.Collections.Generic.List(Of CustomerItem)

        Dim oReturn As New List(Of CustomerItem)

        ' normalize the phonenumber, remove anything thats not a number
        PhoneNumber.PhoneNumber = Utilities.RemoveNonNumeric(PhoneNumber.PhoneNumber)

        ' Only exactly ten digits are searched. An eleven-digit number with a leading country
        ' digit, or a seven-digit local number, returns an empty list.
        If PhoneNumber.PhoneNumber.Length = 10 Then

            'do a search for that phone row in the db
            'first build shopkey search sql string
            ' the length check is to ensure that xxxxxxxxxx or xxx-xxx-xxxx or (xxx) xxx-xxxx are searched properly
            Dim sPhone As String = PhoneNumber.PhoneNumber.Substring(0, 3) & "-" & PhoneNumber.PhoneNumber.Substring(3, 3) & "-" & PhoneNumber.PhoneNumber.Substring(6, 4)

            Dim sSQL As String = String.Empty
            sSQL += " SELECT  Customers.cust_id as CustID "
            sSQL += "  FROM PhoneNum INNER JOIN Customers ON PhoneNum.Cust_ID = Customers.cust_ID "
            sSQL += "  WHERE [PhoneNum].[Phone_No] = '{0}' "
            Dim dtPhones As DataTable = _DatabaseConnection.FillDataTable(String.Format(sSQL, sPhone.toParam()))

            For Each dRow As DataRow In dtPhones.Rows
                ' Each match is read again through GetCustomer, which costs one more query per
                ' customer. A customer with two phone rows holding this number is added twice.
                oReturn.Add(Me.GetCustomer(New CustomerItem(dRow.Item("CustID"))))
                ' With LimitToFirstFound set, the loop stops after the first row, so the list has
                ' at most one entry.
                If LimitToFirstFound Then Exit For
            Next
        End If

        Return oReturn

    End Function

    ''' <summary>
    ''' Numbers that end up with no digits are dropped, so an empty list can mean no usable numbers
    ''' rather than no phone rows.
    ''' </summary>
    Public Overrides Function GetCustomerPhones(Customer As CustomerItem) As System.Collections.Generic.List(Of PhoneNumberItem)

        Dim oReturn As New List(Of PhoneNumberItem)

        Dim sSQL As String = String.Empty
        sSQL += " SELECT PhoneNum.Cust_ID, PhoneNum.Phone_No, PhoneNum.Ext, PhoneDesc.Description"
        sSQL += " FROM PhoneNum, PhoneDesc"
        ' PhoneDescPointer is matched against Counter minus one, so a pointer of 0 joins the
        ' description whose Counter is 1. A phone row with no matching description is left out by
        ' this join.
        sSQL += " WHERE PhoneNum.PhoneDescPointer =  PhoneDesc.Counter - 1 AND PhoneNum.Cust_ID = {0}"
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(sSQL, Customer.CustomerID))
        For Each dRow As DataRow In dt.Rows
            Dim item As New PhoneNumberItem
            ' PhoneID is taken from Cust_ID, so all numbers of one customer share the same
            ' PhoneID.
            item.PhoneID = dRow.Item("Cust_ID")
            item.PhoneType = Utilities.CheckDbNull(dRow.Item("Description"), String.Empty)
            item.Extension = Utilities.CheckDbNull(dRow.Item("Ext"), String.Empty)
            item.PhoneNumber = Utilities.RemoveNonNumeric(Utilities.CheckDbNull(dRow.Item("Phone_No"), String.Empty))


            ' The description is compared as exact text with two configured labels. The first
            ' match marks the number as primary for texting, the second as secondary, and a number
            ' matching neither gets no flag.
            If item.PhoneType = Settings(RalroVexSettingKeys.MessageManagerMobileTitle1) Then
                item.IsPrimarySMS = True
            ElseIf item.PhoneType = Settings(RalroVexSettingKeys.MessageManagerMobileTitle2) Then
                item.IsSecondarySMS = True
            End If

            If IsNumeric(item.PhoneNumber) Then
                oReturn.Add(item)
            End If
        Next


        Return oReturn

    End Function

    ''' <summary>
    ''' Matches the start of "Last, First" or of the company name. For example, "Smi" finds "Smith,
    ''' Ann" and the company "Smith Tire" but not "Ann Smith". The query applies no ordering.
    ''' </summary>
    Public Overrides Function GetCustomers(SearchText As String) As System.Collections.Generic.List(Of CustomerItem)

        Dim oReturn As New List(Of CustomerItem)

        '5.2 search syntax
        Dim sSearch As String

        Dim sSQL As String = String.Empty
        sSQL += " SELECT Customers.cust_ID, Customers.company, Customers.firstname, Customers.lastname, "
        sSQL += "             Customers.address, Customers.city, Customers.state, Customers.zip, "
        sSQL += "             Customers.EmailAddress "
        sSQL += " FROM Customers "
        sSQL += " WHERE (Customers.lastname + ', ' + Customers.firstname) LIKE '{0}%' OR Customers.Company LIKE '{0}%' "

        sSearch = String.Format(sSQL, Utilities.Parameter(SearchText))

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sSearch)
        For Each dRow As DataRow In dt.Rows
            Dim item As New CustomerItem
            item.CustomerID = dRow.Item("cust_ID")
            item.Company = Utilities.CheckDbNull(dRow.Item("company"), String.Empty)
            item.FirstName = Utilities.CheckDbNull(dRow.Item("firstname"), String.Empty)
            item.LastName = Utilities.CheckDbNull(dRow.Item("lastname"), String.Empty)
            item.Address = Utilities.CheckDbNull(dRow.Item("address"), String.Empty)
            item.City = Utilities.CheckDbNull(dRow.Item("city"), String.Empty)
            item.State = Utilities.CheckDbNull(dRow.Item("state"), String.Empty)
            item.Zip = Utilities.CheckDbNull(dRow.Item("zip"), String.Empty)
            item.Email = Utilities.CheckDbNull(dRow.Item("EmailAddress"), String.Empty)
            oReturn.Add(item)
        Next

        Return oReturn

    End Function

    Public Overrides Function GetEmployees() As System.Collections.Generic.List(Of EmployeeItem)

        Dim oReturn As New List(Of EmployeeItem)

        Dim sSQL As String = String.Empty
        ' BOOKMARK becomes the employee ID. BNAME fills both LastName and Name, because no
        ' separate first name is read.
        sSQL += " SELECT Employee.BOOKMARK AS EmployeeID, Employee.BNAME AS LastName"
        sSQL += " FROM Employee"
        ' Rows with Inactive equal to 1 are skipped. A null Inactive also fails the <> comparison
        ' in SQL, so those employees are left out too.
        sSQL += " WHERE Inactive <> 1"

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sSQL)
        For Each dRow As DataRow In dt.Rows
            Dim item As New EmployeeItem
            item.LastName = dRow.Item("LastName")
            item.Name = dRow.Item("LastName")
            item.EmployeeID = dRow.Item("EmployeeID")
            oReturn.Add(item)
        Next

        Return oReturn

    End Function

    Public Overrides Function GetTeamChatMostRecent() As TeamChatItem

        Return New TeamChatItem

    End Function

    Public Overrides Function GetPhoneDescriptions() As System.Collections.Generic.List(Of String)

        Dim oReturn As New List(Of String)

        Dim sSQL As String = "select * from PhoneDesc"
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sSQL)

        For Each drRow As DataRow In dt.Rows
            ' Null and empty descriptions are skipped, so every returned string has text.
            If Utilities.CheckDbNull(drRow.Item("Description"), String.Empty) <> String.Empty Then
                oReturn.Add(drRow.Item("Description"))
            End If
        Next

        Return oReturn

    End Function

    ''' <summary>
    ''' Both GetRecommendations overloads feed this parser. RecommendationID stays empty because
    ''' neither query selects a key, which is why DeleteRecommendation identifies a row by vehicle
    ''' and text instead.
    ''' </summary>
    Private Function ParseRecommendationsDataTable(ByVal Results As DataTable) As List(Of RecommendationItem)

        Dim oReturn As New List(Of RecommendationItem)

        For Each dRow As DataRow In Results.Rows

            Dim oItem As New RecommendationItem
            oItem.RecommendationID = String.Empty
            oItem.RecommendText = dRow.Item("RecommendText")
            oItem.RecommendDate = dRow.Item("RecommendDate")
            oItem.CategoryID = Utilities.CheckDbNull(dRow.Item("CategoryID"), String.Empty)
            oItem.Category = Utilities.CheckDbNull(dRow.Item("Category"), String.Empty)

            ' The inner joins require a matching customer and vehicle, so these checks only skip
            ' rows whose ID is zero or negative.
            If dRow.Item("CustomerID") > 0 Then
                Dim oCustomer As New CustomerItem
                oCustomer.CustomerID = dRow.Item("CustomerID")
                oCustomer.Company = Utilities.CheckDbNull(dRow.Item("Company"), String.Empty)
                oCustomer.FirstName = Utilities.CheckDbNull(dRow.Item("FirstName"), String.Empty)
                oCustomer.LastName = Utilities.CheckDbNull(dRow.Item("LastName"), String.Empty)
                oItem.Customer = oCustomer
            End If
            If dRow.Item("VehicleID") > 0 Then
                Dim oVehicle As New VehicleItem
                oVehicle.VehicleID = dRow.Item("VehicleID")
                oVehicle.Year = Utilities.CheckDbNull(dRow.Item("VehicleYear"), String.Empty)
                oVehicle.Make = Utilities.CheckDbNull(dRow.Item("VehicleMake"), String.Empty)
                oVehicle.Model = Utilities.CheckDbNull(dRow.Item("VehicleModel"), String.Empty)
                oItem.Vehicle = oVehicle
            End If

            oReturn.Add(oItem)

        Next

        Return oReturn

    End Function

    Public Overrides Function GetRecommendations(ByVal Vehicle As VehicleItem) As System.Collections.Generic.List(Of RecommendationItem)

        Dim sSQL As String = String.Empty
        sSQL += " SELECT  Recommendations.RecommendDate, Recommendations.RecommendText, "
        sSQL += "            Customers.cust_ID AS CustomerID, Customers.firstname, Customers.lastname, Customers.company, "
        sSQL += "            Category.Code AS CategoryID, Category.Description AS Category, "
        sSQL += "            Vehicle.Vehicle_ID AS VehicleID, Vehicle.Year AS VehicleYear, Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel"
        ' The inner joins drop recommendations whose vehicle, owner or category code has no
        ' matching row.
        sSQL += " FROM ((Vehicle INNER JOIN Recommendations ON Vehicle.Vehicle_ID = Recommendations.Vehicle_ID) "
        sSQL += "            INNER JOIN Customers ON Vehicle.Cust_ID = Customers.cust_ID) "
        sSQL += "            INNER JOIN Category ON Recommendations.category = Category.Code "
        sSQL += " WHERE Recommendations.Vehicle_ID = {0} "
        sSQL += " ORDER BY Customers.lastname "

        ' Val turns a non-numeric vehicle ID into 0, which matches no recommendations unless a
        ' vehicle has ID 0.
        Return ParseRecommendationsDataTable(_DatabaseConnection.FillDataTable(String.Format(sSQL, Val(Vehicle.VehicleID))))

    End Function

    Public Overrides Function GetRecommendations(ByVal StartDate As Date, ByVal EndDate As Date) As List(Of RecommendationItem)

        Dim sSQL As String = String.Empty
        sSQL += " SELECT  Recommendations.RecommendDate, Recommendations.RecommendText, "
        sSQL += "            Customers.cust_ID AS CustomerID, Customers.firstname, Customers.lastname, Customers.company, "
        sSQL += "            Category.Code AS CategoryID, Category.Description AS Category, "
        sSQL += "            Vehicle.Vehicle_ID AS VehicleID, Vehicle.Year AS VehicleYear, Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel"
        sSQL += " FROM ((Vehicle INNER JOIN Recommendations ON Vehicle.Vehicle_ID = Recommendations.Vehicle_ID) "
        sSQL += "            INNER JOIN Customers ON Vehicle.Cust_ID = Customers.cust_ID) "
        sSQL += "            INNER JOIN Category ON Recommendations.category = Category.Code "
        ' The start date means midnight, and the end date gets 23:59:59 added, so the whole last
        ' day counts. A range of 1 June to 1 June covers that single day.
        sSQL += " WHERE Recommendations.RecommendDate between #{0}# AND #{1} 23:59:59#"
        sSQL += " ORDER BY Lastname"

        Return ParseRecommendationsDataTable(_DatabaseConnection.FillDataTable(String.Format(sSQL, StartDate.ToString("MM/dd/yyyy"), EndDate.ToString("MM/dd/yyyy"))))

    End Function

    ''' <summary>
    ''' Reads only rows whose key starts with "BOT.". Only keys the caller already placed in the
    ''' dictionary are overwritten: unknown stored keys are ignored, and keys with no stored row
    ''' keep the caller's defaults. The same dictionary instance is changed and returned.
    ''' </summary>
    Protected Overrides Function GetSettings(SettingsDictionary As Dictionary(Of String, Object)) As Dictionary(Of String, Object)

        Dim r As DataRowCollection = _DatabaseConnection.FillDataTable("SELECT [key], [VALUE] FROM SharedSettings WHERE [Key] LIKE 'BOT.%'").Rows
        For Each dr As DataRow In r
            If SettingsDictionary.ContainsKey(dr("Key")) Then
                SettingsDictionary(dr("Key")) = dr("Value")
            End If
        Next

        Return SettingsDictionary

    End Function

    ''' <summary>
    ''' Reads only the first shop row. When the table is empty, the returned ShopItem keeps its
    ''' defaults instead of being Nothing.
    ''' </summary>
    Public Overrides Function GetShop() As ShopItem

        Dim oReturn As New ShopItem

        Dim sSQL As String
        sSQL = String.Empty
        sSQL += " SELECT TOP 1 [Shop Information].ID, "
        sSQL += " ShopNumber, [Shop Name] AS ShopName, "
        sSQL += " Address, City, State, Zip AS ZipCode, "
        sSQL += " Phone, Fax, License1, License2, Slogan, Comment"
        sSQL += " FROM [Shop Information];"
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sSQL)
        If dt.Rows.Count = 1 Then
            Dim dRow As DataRow = dt.Rows(0)
            oReturn.Name = dRow.Item("ShopName")
            oReturn.Address = dRow.Item("Address")
            oReturn.City = dRow.Item("City")
            oReturn.State = dRow.Item("State")
            oReturn.Zip = dRow.Item("ZipCode")
            oReturn.Phone = dRow.Item("Phone")

            ' The phone is reduced to digits, so "(555) 010-0199" becomes "5550100199".
            oReturn.Phone = Utilities.RemoveNonNumeric(oReturn.Phone)
        End If

        Return oReturn

    End Function

    ''' <summary>
    ''' GetShop always returns an item, so this list always has exactly one entry.
    ''' </summary>
    Public Overrides Function GetShops() As System.Collections.Generic.List(Of ShopItem)

        Dim oReturn As New List(Of ShopItem)
        oReturn.Add(GetShop)
        Return oReturn

    End Function

    Public Overrides Function GetTeamChat(CurrentUser As EmployeeItem, ChattingWithEmployee As EmployeeItem) As String

        Return String.Empty

    End Function


    ''' <summary>
    ''' The direction text is turned back into the enum by DirectionFromString, the counterpart of
    ''' the DirectionToString used on insert. A null CustID, guid or contact name becomes an empty
    ''' string, so every item gets a CustomerItem.
    ''' </summary>
    Private Function ParseTextMessageDataTable(ByVal Results As DataTable) As List(Of TextMessageItem)

        Dim oReturn As New List(Of TextMessageItem)

        For Each oRow As DataRow In Results.Rows
            Dim oItem As New TextMessageItem
            oItem.Direction = TextMessageItem.DirectionFromString(oRow.Item("direction"))

            oItem.Phone = oRow.Item("phonenum")
            oItem.Message = oRow.Item("textmessage")
            oItem.TimeSent = oRow.Item("TimeSent")
            oItem.Customer = New CustomerItem(If(IsDBNull(oRow.Item("CustID")), "", oRow.Item("CustID").ToString))

            oItem.MessageGuid = If(IsDBNull(oRow.Item("msgGuid")), "", oRow.Item("msgGuid").ToString)
            oItem.ContactName = If(IsDBNull(oRow.Item("CustName")), "", oRow.Item("CustName").ToString)

            oReturn.Add(oItem)
        Next


        Return oReturn

    End Function

    Public Overrides Function GetTextMessages(NumberOfMessages As Integer) As System.Collections.Generic.List(Of TextMessageItem)

        ' Return the top n distinct messages
        Dim sSQL As String = "SELECT DISTINCT TOP {0}  *  from BOT_Text_Transaction ORDER BY TimeSent DESC"
        ' DISTINCT collapses rows that are identical in every column, and TOP n keeps the n newest
        ' by TimeSent. Each 160-character part of a long message is its own row, so one long
        ' message can use several of the n places.
        sSQL = String.Format(sSQL, NumberOfMessages.ToString)
        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(sSQL))

    End Function

    Public Overrides Function GetTextMessagesByCustomer(Customer As CustomerItem) As System.Collections.Generic.List(Of TextMessageItem)

        ' Val turns a non-numeric ID into 0. The thread comes back oldest first, the reverse of
        ' GetTextMessages.
        Dim sSQL As String = "SELECT DISTINCT  *  from BOT_Text_Transaction Where CustID = {0} ORDER BY TimeSent ASC"
        sSQL = String.Format(sSQL, Val(Customer.CustomerID))

        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(sSQL))

    End Function

    Public Overrides Function GetTextMessagesByCustomerPhone(Phone As PhoneNumberItem) As System.Collections.Generic.List(Of TextMessageItem)

        ' The phone is matched as exact text, so it must be passed in the same form it had when
        ' InsertTextMessageTransaction stored it.
        Dim sSQL As String = "SELECT DISTINCT  *  from BOT_Text_Transaction Where PhoneNum = '{0}' ORDER BY TimeSent ASC"
        sSQL = String.Format(sSQL, Utilities.Parameter(Phone.PhoneNumber))

        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(sSQL))

    End Function

    Public Overrides Function GetTextMessageTempate(ByRef inID As String) As TitleDescriptionItem

        ' Val turns a non-numeric ID into 0. Only the first returned row is used, and Nothing
        ' comes back when no row matches.
        Dim SQL As String = "select * from BOT_Text_Template where templateid = " & Val(inID)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)

        If dt.Rows.Count > 0 Then

            Return New TitleDescriptionItem(dt.Rows(0)("TemplateID"), dt.Rows(0)("TemplateName"), dt.Rows(0)("TemplateMessage"))

        Else

            Return Nothing

        End If


    End Function

    Public Overrides Function GetTextMessageTemplates() As System.Collections.Generic.List(Of TitleDescriptionItem)
        Dim SQL As String
        Dim oReturn As New List(Of TitleDescriptionItem)

        ' There is no ORDER BY, so templates come back in the database's order, and TemplateShow
        ' is not read.
        SQL = "SELECT * FROM BOT_Text_Template  "

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each dRow As DataRow In dt.Rows
            Dim oItem As New TitleDescriptionItem(dRow.Item("TemplateID").ToString, dRow.Item("TemplateName"), dRow.Item("TemplateMessage"))
            oReturn.Add(oItem)
        Next


        Return oReturn
    End Function

    ''' <summary>
    ''' Same contract as GetCustomer: Nothing unless the ID is numeric and exactly one vehicle row
    ''' matches. The caller's ID is copied into the result, because the query does not select it.
    ''' </summary>
    Public Overrides Function GetVehicle(Vehicle As VehicleItem) As VehicleItem

        Dim oReturn As VehicleItem = Nothing

        If IsNumeric(Vehicle.VehicleID) Then

            Dim sSQL As String = String.Empty
            sSQL += "  SELECT vehicle.[Year] AS VehicleYear, vehicle.[Make] AS VehicleMake, vehicle.[Model] AS VehicleModel,  "
            sSQL += "            vehicle.UnitNo, vehicle.License, vehicle.Vin"
            sSQL += " FROM vehicle"
            sSQL += " WHERE Vehicle_ID = {0}"
            sSQL = String.Format(sSQL, Vehicle.VehicleID)

            Dim dt As DataTable = _DatabaseConnection.FillDataTable(sSQL)

            If dt.Rows.Count = 1 Then

                Dim dRow As DataRow = dt.Rows(0)

                oReturn = New VehicleItem
                oReturn.VehicleID = Vehicle.VehicleID

                oReturn.Year = Utilities.CheckDbNull(dRow.Item("VehicleYear"), String.Empty)
                oReturn.Make = Utilities.CheckDbNull(dRow.Item("VehicleMake"), String.Empty)
                oReturn.Model = Utilities.CheckDbNull(dRow.Item("VehicleModel"), String.Empty)

                oReturn.License = Utilities.CheckDbNull(dRow.Item("License"), String.Empty)
                oReturn.VIN = Utilities.CheckDbNull(dRow.Item("Vin"), String.Empty)
                oReturn.UnitNumber = Utilities.CheckDbNull(dRow.Item("UnitNo"), String.Empty)

            End If
        End If
        Return oReturn

    End Function

    ''' <summary>
    ''' Lists every Status row typed as an estimate, repair order or invoice, joined to its vehicle
    ''' and customer. Rows missing either one are dropped by the inner joins.
    ''' </summary>
    Public Overrides Function GetWorkInProgress() As System.Collections.Generic.List(Of WorkOrderItem)

        Dim oReturn As New List(Of WorkOrderItem)

        Dim sSQL As String = String.Empty
        sSQL += "SELECT s.cust_id AS CustomerID, s.Vehicle_ID AS VehicleID, s.type AS OrderType, "
        sSQL += "        s.lineno AS OrderID,  s.recno AS OrderNumber, "
        sSQL += "        Customers.firstname, Customers.lastname, Customers.company, "
        sSQL += "        v.[Year] AS VehicleYear,  v.Make AS VehicleMake, v.Model AS VehicleModel, odom_in As OdometerIn, odom_out as OdometerOut "
        sSQL += " FROM (Status AS s INNER JOIN vehicle AS v ON s.vehicle_id = v.vehicle_id) "
        sSQL += "        INNER JOIN Customers ON s.cust_ID = Customers.cust_ID "
        sSQL += " WHERE s.type in ('EST', 'RO', 'INV') "

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sSQL)
        For Each dRow As DataRow In dt.Rows

            Dim oItem As New WorkOrderItem
            oItem.WorkOrderID = dRow.Item("OrderID")
            ' OrderNumber is compared as text with "0". An empty value or "0" falls back to the
            ' line number, while "15" is kept as the order number.
            If Not String.IsNullOrEmpty(dRow.Item("OrderNumber")) AndAlso dRow.Item("OrderNumber").ToString > "0" Then
                oItem.WorkOrderNumber = dRow.Item("OrderNumber")
            Else
                oItem.WorkOrderNumber = oItem.WorkOrderID
            End If
            oItem.OdometerIn = dRow.Item("OdometerIn")
            oItem.OdometerOut = dRow.Item("OdometerOut")

            ' The WHERE clause allows only these three types, so each row matches one of the
            ' cases.
            Select Case dRow.Item("OrderType")

                Case "EST"
                    oItem.WorkOrderType = WorkOrderItem.OrderType.Estimate
                Case "RO"
                    oItem.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                Case "INV"
                    oItem.WorkOrderType = WorkOrderItem.OrderType.Invoice

            End Select

            ' A customer and a vehicle are attached only when their IDs are positive.
            If dRow.Item("CustomerID") > 0 Then
                Dim oCustomer As New CustomerItem
                oCustomer.CustomerID = dRow.Item("CustomerID")
                oCustomer.Company = Utilities.CheckDbNull(dRow.Item("Company"), String.Empty)
                oCustomer.FirstName = Utilities.CheckDbNull(dRow.Item("FirstName"), String.Empty)
                oCustomer.LastName = Utilities.CheckDbNull(dRow.Item("LastName"), String.Empty)
                oItem.Customer = oCustomer
            End If
            If dRow.Item("VehicleID") > 0 Then
                Dim oVehicle As New VehicleItem
                oVehicle.VehicleID = dRow.Item("VehicleID")
                oVehicle.Year = Utilities.CheckDbNull(dRow.Item("VehicleYear"), String.Empty)
                oVehicle.Make = Utilities.CheckDbNull(dRow.Item("VehicleMake"), String.Empty)
                oVehicle.Model = Utilities.CheckDbNull(dRow.Item("VehicleModel"), String.Empty)
                oItem.Vehicle = oVehicle
            End If

            oReturn.Add(oItem)

        Next

        Return oReturn

    End Function

    ''' <summary>
    ''' Looks up one Status row by its line number, the WorkOrderID passed through Val. The LEFT
    ''' JOINs let an order with no customer or vehicle still load. Returns Nothing unless exactly
    ''' one row matches, and History rows are not searched here.
    ''' </summary>
    Public Overrides Function GetWorkOrder(WorkOrder As WorkOrderItem) As WorkOrderItem

        Dim oReturn As WorkOrderItem = Nothing

        Dim sSQL As String = String.Empty
        sSQL += " SELECT Status.lineno AS OrderID, Status.Recno AS OrderNumber, Status.type AS OrderType, "
        sSQL += "             Status.cust_ID AS CustomerID,  Customers.firstname, Customers.lastname, Customers.company, "
        sSQL += "             Status.vehicle_ID AS VehicleID, Vehicle.Year AS VehicleYear, Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel,  odom_in As OdometerIn, odom_out as OdometerOut, sched as OrderDate    "
        sSQL += " FROM (Status LEFT JOIN Customers ON Status.cust_ID = Customers.cust_ID) LEFT JOIN Vehicle ON Status.vehicle_ID = Vehicle.Vehicle_ID "
        sSQL += " WHERE Status.Lineno = {0} "
        sSQL = String.Format(sSQL, Val(WorkOrder.WorkOrderID))

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sSQL)
        If dt.Rows.Count = 1 Then

            Dim dRow As DataRow = dt.Rows(0)

            oReturn = New WorkOrderItem
            oReturn.WorkOrderID = dRow.Item("OrderID")
            oReturn.WorkOrderNumber = dRow.Item("OrderNumber")
            oReturn.OdometerIn = dRow.Item("OdometerIn")
            oReturn.OdometerOut = dRow.Item("OdometerOut")
            oReturn.OrderDate = dRow.Item("OrderDate")

            ' Any type other than EST or RO is treated as an invoice.
            Select Case dRow.Item("OrderType")

                Case "EST"
                    oReturn.WorkOrderType = WorkOrderItem.OrderType.Estimate
                Case "RO"
                    oReturn.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                Case Else
                    oReturn.WorkOrderType = WorkOrderItem.OrderType.Invoice

            End Select

            ' The DBNull test comes first and AndAlso stops there, so the > 0 comparison never
            ' sees a null from the LEFT JOIN.
            If Not IsDBNull(dRow.Item("CustomerID")) AndAlso dRow.Item("CustomerID") > 0 Then
                Dim oCustomer As New CustomerItem
                oCustomer.CustomerID = dRow.Item("CustomerID")
                oCustomer.Company = Utilities.CheckDbNull(dRow.Item("company"), String.Empty)
                oCustomer.FirstName = Utilities.CheckDbNull(dRow.Item("firstname"), String.Empty)
                oCustomer.LastName = Utilities.CheckDbNull(dRow.Item("lastname"), String.Empty)
                oReturn.Customer = oCustomer
            End If
            If Not IsDBNull(dRow.Item("VehicleID")) AndAlso dRow.Item("VehicleID") > 0 Then
                Dim oVehicle As New VehicleItem
                oVehicle.VehicleID = dRow.Item("VehicleID")
                oVehicle.Year = Utilities.CheckDbNull(dRow.Item("VehicleYear"), String.Empty)
                oVehicle.Make = Utilities.CheckDbNull(dRow.Item("VehicleMake"), String.Empty)
                oVehicle.Model = Utilities.CheckDbNull(dRow.Item("VehicleModel"), String.Empty)
                oReturn.Vehicle = oVehicle
            End If
        End If

        Return oReturn

        End Function

    ''' <summary>
    ''' Reads the order that is open on the shop program's screen. Returns Nothing when no known
    ''' window is found, or when the order field is empty or not numeric.
    ''' </summary>
    Public Overrides Function GetWorkOrderFromScreen() As WorkOrderItem

        Dim oReturn As WorkOrderItem = Nothing

        'first see if in v5
        Dim WorkOrderHandle As IntPtr = Win32Helper.FindWindow("Afx:400000:b:10003:6:6e750233", Nothing)
        If WorkOrderHandle = 0 Then
            'see if we are on ShopKey5 Shop Management
            WorkOrderHandle = Win32Helper.FindWindow(Nothing, "ShopKey5 Shop Management")
        End If
        If WorkOrderHandle = 0 Then
            'see if we are on ShopKey5 Service Writer
            WorkOrderHandle = Win32Helper.FindWindow(Nothing, "ShopKey5 Service Writer")
        End If
        If WorkOrderHandle = 0 Then
            'we are not on ShopKey5, see if we are on ManagerPlus
            WorkOrderHandle = Win32Helper.FindWindow(Nothing, "ManagerPlus")
        End If
        If WorkOrderHandle = 0 Then
            'we are not on ManagerPlus either, see if we are on Manager
            WorkOrderHandle = Win32Helper.FindWindow(Nothing, "Manager")
        End If

        If WorkOrderHandle <> 0 Then
            'grab the frame that contains the work order number
            Dim ShopKeyTabContainer As IntPtr = Win32Helper.FindWindowEx(WorkOrderHandle, CType(0, IntPtr), "#32770", Nothing)
            ShopKeyTabContainer = Win32Helper.FindWindowEx(WorkOrderHandle, ShopKeyTabContainer, "#32770", Nothing)

            'grab the estimate number from the RO/Est screen
            'grab the next handle, which is an edit window
            Dim OrderNumberHandle As IntPtr = Win32Helper.FindWindowEx(ShopKeyTabContainer, CType(0, IntPtr), "Edit", Nothing)
            Dim sOrderNumber As String = Win32Helper.GetTextFromHandle(OrderNumberHandle)
            'take some steps to determine if the estimate label is on the screen
            If sOrderNumber <> String.Empty AndAlso IsNumeric(sOrderNumber) Then
                'now look for the estimate label
                Dim IsEstimate As Boolean
                ' A Static control whose caption is exactly "Estimate # " means the number on
                ' screen is already a line number; without that control the number is a record
                ' number.
                If Win32Helper.FindWindowEx(ShopKeyTabContainer, CType(0, IntPtr), "Static", "Estimate # ") <> 0 Then
                    IsEstimate = True
                Else
                    IsEstimate = False
                End If

                If Not IsEstimate Then
                    'this is an invoice
                    Dim sSQL As String = "SELECT lineno from [Status] where Recno = " & sOrderNumber
                    sOrderNumber = _DatabaseConnection.Scalar(sSQL)

                End If

                Return GetWorkOrder(New WorkOrderItem(sOrderNumber))
            End If

        End If

        Return oReturn

    End Function

    ''' <summary>
    ''' Single quotes in the key and value are doubled before formatting, so a value such as it's is
    ''' stored intact. A key is updated only when exactly one row holds it; with no row, or with
    ''' duplicate rows, a new row is inserted. The timestamp column is never written.
    ''' </summary>
    Protected Overrides Sub InsertOrUpdateSetting(Key As String, Value As Object)

        Dim sSQL As String = String.Format("SELECT [value] from SharedSettings WHERE [key] = '{0}'", Key.Replace("'", "''"))
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sSQL)
        If dt.Rows.Count = 1 Then
            sSQL = "UPDATE SharedSettings  set [value] = '{1}' where [key] = '{0}'"
            _DatabaseConnection.Execute(String.Format(sSQL, Key.Replace("'", "''"), Value.ToString.Replace("'", "''")))
        Else
            sSQL = "insert into SharedSettings ([key], [value])  values ('{0}', '{1}') "
            _DatabaseConnection.Execute(String.Format(sSQL, Key.Replace("'", "''"), Value.ToString.Replace("'", "''")))
        End If

    End Sub

#End Region

#Region "Insert Methods"

    ''' <summary>
    ''' ODBC binds the ? markers by position, in the order the parameters are added, so the
    ''' AddWithValue calls must stay in column order; the @ names play no part in matching. NOW()
    ''' sets the timestamp on the database side.
    ''' </summary>
    Public Overrides Sub InsertTeamChat(TeamChat As TeamChatItem)

        Dim SQL As String = String.Empty
        SQL += " INSERT INTO  BOT_Mobile_TeamChat (SentFromUserID, SentToUserID, MessageText, DateTimeStamp )"
        SQL += "      VALUES  (?, ?, ?, NOW())"

        Dim oCommand As New OdbcCommand(SQL)
        oCommand.Parameters.AddWithValue("@SentFromUserID", TeamChat.SentFromUser.EmployeeID)
        ' A message with no recipient is stored with a null SentToUserID.
        oCommand.Parameters.AddWithValue("@SentToUserID", If(TeamChat.SentToUser Is Nothing, DBNull.Value, TeamChat.SentToUser.EmployeeID))
        oCommand.Parameters.AddWithValue("@MessageText", TeamChat.MessageText)

        _DatabaseConnection.Execute(oCommand)

    End Sub

    ''' <summary>
    ''' The insert does not return the new key, so the ID is found by selecting a row with the same
    ''' name and message. If an identical template already exists, TOP 1 may return the older row's
    ''' ID. TemplateShow is left unset.
    ''' </summary>
    Public Overrides Function InsertTextMessageTemplate(TextTemplate As TitleDescriptionItem) As Integer

        Dim SQL As String = String.Empty
        SQL = " INSERT INTO BOT_Text_Template(TemplateName, TemplateMessage) "
        SQL += " VALUES('{0}', '{1}') "
        SQL = String.Format(SQL, Utilities.Parameter(TextTemplate.Title), Utilities.Parameter(TextTemplate.Description))
        _DatabaseConnection.Execute(SQL)

        SQL = " SELECT TOP 1 TemplateID"
        SQL += " FROM BOT_Text_Template"
        SQL += " WHERE TemplateName = '{0}'"
        SQL += "      AND TemplateMessage = '{1}'"
        Return _DatabaseConnection.Scalar(String.Format(SQL, Utilities.Parameter(TextTemplate.Title), Utilities.Parameter(TextTemplate.Description)))

    End Function

    ''' <summary>
    ''' A message longer than 160 characters is stored as several rows, each holding one slice with
    ''' the same phone, time, direction and guid. For example, 350 characters become parts of 160,
    ''' 160 and 30. The function returns True whenever it does not throw.
    ''' </summary>
    Public Overrides Function InsertTextMessageTransaction(TextMessage As TextMessageItem) As Boolean

        Dim messages As New List(Of String)
        Dim position = 0
        ' The condition is tested after the body, so an empty message still produces one row with
        ' empty text.
        Do
            ' The remaining length is checked first because Substring(position, 160) throws when
            ' fewer than 160 characters remain.
            If (TextMessage.Message.Substring(position).Length > 160) Then
                messages.Add(TextMessage.Message.Substring(position, 160))
            Else
                messages.Add(TextMessage.Message.Substring(position))
            End If
            position += 160
        Loop While (position < TextMessage.Message.Length)

        For Each msgString In messages
            Dim SQL As String = String.Empty
            SQL += " INSERT INTO BOT_Text_Transaction (PhoneNum, TextMessage, TimeSent, Direction, CustID, msgGUID, CustName)"
            SQL += " VALUES(?,?,?,?,?,?,?)"

            ' A missing customer is replaced with an empty CustomerItem on the caller's object,
            ' and it stays set after the call.
            If TextMessage.Customer Is Nothing Then
                TextMessage.Customer = New CustomerItem
            End If

            ' The seven parameters are bound by position and must follow the column list in the
            ' INSERT above.
            Dim oCommand As New OdbcCommand(SQL)
            oCommand.Parameters.AddWithValue("PhoneNum", TextMessage.Phone)
            oCommand.Parameters.AddWithValue("TextMessage", msgString)
            oCommand.Parameters.AddWithValue("TimeSent", TextMessage.TimeSent)
            oCommand.Parameters.AddWithValue("Direction", TextMessageItem.DirectionToString(TextMessage.Direction))
            oCommand.Parameters.AddWithValue("CustID", Utilities.MakeDbNull(TextMessage.Customer.CustomerID, String.Empty))
            oCommand.Parameters.AddWithValue("msgGUID", TextMessage.MessageGuid)
            oCommand.Parameters.AddWithValue("CustName", TextMessage.ContactName)

            _DatabaseConnection.Execute(oCommand)
        Next
        Return True

    End Function

#End Region

#Region "Update Methods"

    ''' <summary>
    ''' Matches GetShops, which always returns a single shop.
    ''' </summary>
    Public Overrides Function IsMultiLocation() As Boolean

        Return False

    End Function

    Public Overrides Sub UpdateAppointment(Appointment As AppointmentItem)

        ' The placeholders are ID, note and date. Val turns a non-numeric ID into 0, so such a
        ' call updates no row unless one has key 0.
        Dim SQL As String = "UPDATE Schedule SET [Notes] = '{1}', sched = {2} WHERE KeyUnique = {0}"

        ' The date is written on a 12-hour clock with an AM/PM marker. For example, 14:30 on 3
        ' March 2024 becomes #03/03/2024 02:30:00 PM#; without the tt marker, afternoon times
        ' would be read as morning.
        SQL = String.Format(SQL, Val(Appointment.AppointmentID), Utilities.Parameter(Appointment.Note), "#" & Appointment.AppointmentDate.ToString("MM/dd/yyyy hh:mm:ss tt") & "#")
        _DatabaseConnection.Execute(SQL)

    End Sub

    Public Overrides Sub UpdateTextMessageTemplate(TextTemplate As TitleDescriptionItem)
        Dim SQL As String = String.Empty
        SQL += " UPDATE [BOT_Text_Template]"
        SQL += "    SET [TemplateName] = '{1}' "
        SQL += "       ,[TemplateMessage] = '{2}' "
        SQL += "  WHERE [TemplateID] = {0}"
        ' The template ID goes through Val, and the name and message fill placeholders 1 and 2.
        SQL = String.Format(SQL, Val(TextTemplate.ID), Utilities.Parameter(TextTemplate.Title), Utilities.Parameter(TextTemplate.Description))
        _DatabaseConnection.Execute(SQL)
    End Sub

#End Region

#Region "Last Service Printsticker"


    ''' <summary>
    ''' Computes average miles per day from the vehicle's lowest recorded odometer in History up to
    ''' CurrentOdometer, spread over the days since that visit. Returns 0 when there is no history,
    ''' when that visit is dated today or later, or when the result would be negative.
    ''' </summary>
    Public Overrides Function GetVehicleOdometerPerDay(Vehicle As VehicleItem, CurrentOdometer As Integer) As Integer

        Dim iReturn As Integer = 0

        'Grab the oldest odometer and date from the history
        Dim iDateCount As Integer
        Dim oldOdom As Integer
        Dim oldDate As Date

        Dim sSQL As String = String.Empty
        ' Each visit counts the larger of odom_in and odom_out, and visits where both are 0 are
        ' skipped. The ascending order makes TOP 1 the lowest reading, which is used as the
        ' starting point.
        sSQL += "                 SELECT TOP 1 iif(odom_in > odom_out, odom_in, odom_out) as Odom, DatePosted from [History]"
        sSQL += "            where (odom_in <> 0 OR odom_out <> 0) and vehicle_id =  {0}"
        sSQL += "                 Order By iif(odom_in > odom_out, odom_in, odom_out)"

        sSQL = String.Format(sSQL, Val(Vehicle.VehicleID))

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sSQL)
        If dt.Rows.Count > 0 Then

            oldOdom = CInt(dt.Rows(0).Item("Odom"))
            oldDate = CDate(dt.Rows(0).Item("DatePosted"))
            iDateCount = DateDiff(DateInterval.Day, oldDate, DateTime.Today)

            Dim newOdom As Integer = CurrentOdometer
            Dim iOdomDiff As Integer = newOdom - oldOdom

            If iDateCount > 0 Then
                ' CInt rounds halves to the nearest even number. For example, 43050 minus 40000 is
                ' 3050 miles over 100 days, which gives 30.5 and becomes 30, while 30.6 would
                ' become 31.
                iReturn = CInt(iOdomDiff / iDateCount)
                If iReturn < 0 Then iReturn = 0
            End If

        End If
        Return iReturn


    End Function

    Public Overrides Function InsertAppointment(Appointment As AppointmentItem) As AppointmentItem

        ' Appointment keys do not come from the database. The next key is the value stored in the
        ' counter file plus one, and it is written back below so the next call continues from it.
        Dim oLastUsed As New LastUsedHelper
        Appointment.AppointmentID = CInt(oLastUsed.ReadScheduleID) + 1

        Dim SQL As String = String.Empty
        SQL += "INSERT INTO Schedule(keyUnique, sched, custname, notes, recordtype, nCustNo, category, estlaborhours)"
        ' recordtype is fixed at 0. The seven ? markers are bound by position, so the parameters
        ' below must follow the column list.
        SQL += "SELECT ?, ?, ?, ?, 0, ?, ?, ? "

        Dim oCommand As New OdbcCommand(SQL)
        oCommand.Parameters.AddWithValue("@keyUnique", CInt(Appointment.AppointmentID))
        oCommand.Parameters.AddWithValue("@sched", Appointment.AppointmentDate)
        oCommand.Parameters.AddWithValue("@custname", Appointment.Customer.ToString)
        oCommand.Parameters.AddWithValue("@notes", Appointment.Note)
        oCommand.Parameters.AddWithValue("@nCustNo", Appointment.Customer.CustomerID)
        oCommand.Parameters.AddWithValue("@category", Appointment.CategoryID)
        oCommand.Parameters.AddWithValue("@estlaborhours", Appointment.Hours)

        _DatabaseConnection.ExecuteAsync(oCommand)
        ' The stored value is the key just used, so the next InsertAppointment adds one to it.
        oLastUsed.WriteScheduleID(Appointment.AppointmentID)

        Return Appointment

    End Function

    Public Overrides Function GetBlackOutDates() As System.Collections.Generic.List(Of Date)

        Dim oReturn As New List(Of Date)

        ' Dates come back earliest first.
        Dim dt As DataTable = _DatabaseConnection.FillDataTable("SELECT BlackOutDate FROM  BOT_LSP_BlackOut ORDER BY BlackOutDate")
        For Each dRow As DataRow In dt.Rows
            oReturn.Add(dRow.Item("BlackOutDate"))
        Next

        Return oReturn

    End Function

    Public Overrides Sub DeleteBlackOutDate(ByVal BlackOutDate As Date)

        ' Only the date part is used, so a BlackOutDate with any time of day matches that day, and
        ' every row for that date is removed.
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_LSP_BlackOut WHERE BlackOutDate =  #{0}# ", BlackOutDate.Date.ToString("yyyy-MM-dd")))

    End Sub

    Public Overrides Sub InsertBlackOutDate(ByVal BlackOutDate As Date)

        ' Existing dates are not checked, so inserting a date twice adds a second row;
        ' DeleteBlackOutDate later removes both.
        _DatabaseConnection.Execute(String.Format("INSERT INTO  BOT_LSP_BlackOut  (BlackOutDate) VALUES (#{0}#)", BlackOutDate.Date.ToString("yyyy-MM-dd")))

    End Sub

    Public Overrides Function InsertRecommendation(Recommendation As RecommendationItem) As RecommendationItem


        ' A recommendation without a category is not stored, but the item is still returned
        ' unchanged.
        If Recommendation.CategoryID <> String.Empty Then
            Dim SQL As String = String.Empty
            SQL += " 		INSERT INTO Recommendations (Vehicle_Id, RecommendDate, RecommendText, DateEntered, [category], FollowUpDate)"
            ' DateEntered is set by NOW(), and FollowUpDate gets a fixed 1970-01-01 value.
            SQL += " 		SELECT ?, ?, ?, NOW(), ?, '1970-01-01'"

            Dim oCommand As New OdbcCommand(SQL)
            oCommand.Parameters.AddWithValue("@VehicleID", Recommendation.Vehicle.VehicleID)
            ' The date part is kept and the time is set to 7:00 PM. The value is formatted and
            ' parsed with the invariant culture so the result does not depend on regional
            ' settings. For example, 3 March 2024 09:15 becomes 3 March 2024 19:00.
            oCommand.Parameters.AddWithValue("@RecommendDate", DateTime.Parse(Recommendation.RecommendDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 7:00:00 PM", System.Globalization.CultureInfo.InvariantCulture))
            oCommand.Parameters.AddWithValue("@Note", Recommendation.RecommendText)
            oCommand.Parameters.AddWithValue("@CategoryID", Recommendation.CategoryID)

            _DatabaseConnection.Execute(oCommand)

        End If

        Return Recommendation

    End Function

    ''' <summary>
    ''' Reads the odometer from the open order screen. It returns the larger of the in and out
    ''' readings, or the one that is present when only one is numeric. It returns 0 when neither is
    ''' numeric, no window is found, or conversion fails.
    ''' </summary>
    Public Overrides Function GetVehicleOdometerFromScreen() As Integer


        'first see if in v5
        Dim WorkOrderHandle As IntPtr = Win32Helper.FindWindow("Afx:400000:b:10003:6:6e750233", Nothing)
        If WorkOrderHandle = 0 Then
            'see if we are on ShopKey5 Shop Management
            WorkOrderHandle = Win32Helper.FindWindow(Nothing, "ShopKey5 Shop Management")
        End If
        If WorkOrderHandle = 0 Then
            'see if we are on ShopKey5 Service Writer
            WorkOrderHandle = Win32Helper.FindWindow(Nothing, "ShopKey5 Service Writer")
        End If
        If WorkOrderHandle = 0 Then
            'we are not on ShopKey5, see if we are on ManagerPlus
            WorkOrderHandle = Win32Helper.FindWindow(Nothing, "ManagerPlus")
        End If
        If WorkOrderHandle = 0 Then
            'we are not on ManagerPlus either, see if we are on Manager
            WorkOrderHandle = Win32Helper.FindWindow(Nothing, "Manager")
        End If

        If WorkOrderHandle <> 0 Then
            'grab the frame that contains the odometers
            Dim ShopKeyTabContainer As IntPtr = Win32Helper.FindWindowEx(WorkOrderHandle, CType(0, IntPtr), "#32770", Nothing)
            ShopKeyTabContainer = Win32Helper.FindWindowEx(WorkOrderHandle, ShopKeyTabContainer, "#32770", Nothing)
            ShopKeyTabContainer = Win32Helper.FindWindowEx(ShopKeyTabContainer, CType(0, IntPtr), "#32770", Nothing)
            'grab the Odometer In from the RO/Est screen
            'grab the next handle, which is an edit window
            Dim OdometerInHandle As IntPtr = Win32Helper.FindWindowEx(ShopKeyTabContainer, CType(0, IntPtr), "Edit", Nothing)
            OdometerInHandle = Win32Helper.FindWindowEx(ShopKeyTabContainer, OdometerInHandle, "Edit", Nothing)
            OdometerInHandle = Win32Helper.FindWindowEx(ShopKeyTabContainer, OdometerInHandle, "Edit", Nothing)
            'the next window to the right would be Odometer out
            Dim OdometerOutHandle As IntPtr = Win32Helper.FindWindowEx(ShopKeyTabContainer, OdometerInHandle, "Edit", Nothing)

            ' IsNumeric accepts text that an Integer cannot hold, such as "3000000000". CType then
            ' throws, and the Catch turns that into 0. For normal input, in 45000 and out 45210
            ' returns 45210.
            Try
                'collect the in and out odometers
                Dim sOdomIn As String = Win32Helper.GetTextFromHandle(OdometerInHandle)
                Dim sOdomOut As String = Win32Helper.GetTextFromHandle(OdometerOutHandle)

                'make sure that something is in at least one of these
                If Not IsNumeric(sOdomIn) And Not IsNumeric(sOdomOut) Then Return 0
                'if the in odometer is blank...
                If Not IsNumeric(sOdomIn) Then Return CType(sOdomOut, Integer)
                'OR if no out odometer has been entered, yet...
                If Not IsNumeric(sOdomOut) Then Return CType(sOdomIn, Integer)
                'figure out the most recent odometer and assign that value
                'this should NOT have an ELSE, because it's possible that both could be equal
                If Val(sOdomIn) >= Val(sOdomOut) Then Return CType(sOdomIn, Integer)
                If Val(sOdomIn) < Val(sOdomOut) Then Return CType(sOdomOut, Integer)
            Catch ex As Exception
                Return 0
            End Try
        End If

        Return 0

    End Function

    ''' <summary>
    ''' GetCloudPrint reads these rows back by computer name and DateTimeStamp; NOW() fills the
    ''' timestamp.
    ''' </summary>
    Public Overrides Sub InsertCloudPrint(CloudPrint As CloudPrintItem)

        Dim SQL As String = String.Empty
        SQL += " INSERT INTO  BOT_LSP_AutoPrint (PrintType, VehicleID, CurrentMiles, SelectedInterval, ComputerName, StickerData, DateTimeStamp)"
        SQL += " VALUES (?, ?, ?, ?, ?, ?, now())"

        Dim oCommand As New OdbcCommand(SQL)
        oCommand.Parameters.AddWithValue("@PrintType", CloudPrint.PrintType)
        oCommand.Parameters.AddWithValue("@VehicleID", CloudPrint.VehicleID)
        oCommand.Parameters.AddWithValue("@CurrentMiles", CloudPrint.CurrentMiles)
        oCommand.Parameters.AddWithValue("@SelectedInterval", CloudPrint.SelectedInterval)
        oCommand.Parameters.AddWithValue("@ComputerName", CloudPrint.ComputerName)
        oCommand.Parameters.AddWithValue("@StickerData", CloudPrint.StickerData)

        _DatabaseConnection.Execute(oCommand)

    End Sub


    ''' <summary>
    ''' Returns Nothing for a Nothing vehicle or when no customer row is linked to it. Otherwise it
    ''' returns whatever GetCustomer gives for that owner's ID, which can itself be Nothing.
    ''' </summary>
    Public Overrides Function GetCustomerFromVehicle(Vehicle As VehicleItem) As CustomerItem

        Dim oReturn As CustomerItem = Nothing

        'make sure the vehicle item that was passed to this routine is not null/empty
        If Vehicle IsNot Nothing Then

            Dim SQL As String = String.Empty
            SQL += "              SELECT        TOP  1  Customers.Cust_ID AS CustomerID"
            SQL += "              FROM             Customers INNER JOIN"
            SQL += "                                        Vehicle ON  Customers.Cust_Id =  Vehicle.Cust_Id"
            SQL += "              WHERE Vehicle.Vehicle_ID = {0}"
            ' Val turns a non-numeric vehicle ID into 0.
            SQL = String.Format(SQL, Val(Vehicle.VehicleID))

            Dim Result As String = _DatabaseConnection.Scalar(SQL)

            If Result IsNot Nothing AndAlso IsNumeric(Result) Then
                oReturn = Me.GetCustomer(New CustomerItem(Result))
            End If
        End If

        Return oReturn

    End Function

    Public Overrides Sub DeleteRecommendation(ByVal Recommendation As RecommendationItem)

        If Recommendation.Vehicle IsNot Nothing AndAlso IsNumeric(Recommendation.Vehicle.VehicleID) Then
            ' The item carries no key, so the row is found by vehicle and exact text. Every
            ' recommendation on that vehicle with the same text is deleted together.
            _DatabaseConnection.Execute(String.Format("DELETE FROM Recommendations WHERE Vehicle_ID = {0} AND RecommendText = '{1}' ", Recommendation.Vehicle.VehicleID, Utilities.Parameter(Recommendation.RecommendText)))
        End If

    End Sub

    Public Overrides Function GetCannedJobs() As List(Of CannedJobItem)

        Return New List(Of CannedJobItem)

    End Function

    Public Overrides Function GetCannedJobs(WorkOrder As WorkOrderItem) As List(Of CannedJobItem)

        'not implemented
        Return New List(Of CannedJobItem)

    End Function

#End Region

#Region "Advanced Scheduling"

    Public Overrides Sub DeleteAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)

        'This feature is not available for this Shop Management System

    End Sub

    Public Overrides Function GetAdvancedSchedules() As System.Collections.Generic.List(Of AdvancedScheduleItem)

        'This feature is not available for this Shop Management System
        Return New List(Of AdvancedScheduleItem)

    End Function

    Public Overrides Sub InsertAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)

        'This feature is not available for this Shop Management System

    End Sub

#End Region

#Region "Lube Advisor Version 2"

#Region "Lube Advisor"

    ''' <summary>
    ''' Returns the most recent saved selection for the vehicle. Returns Nothing for a missing or
    ''' non-numeric vehicle, or when nothing has been saved.
    ''' </summary>
    Public Overrides Function GetLubeStickerSelection(Vehicle As VehicleItem) As LubeStickerItem

        Dim oReturn As LubeStickerItem = Nothing
        If Vehicle IsNot Nothing AndAlso IsNumeric(Vehicle.VehicleID) Then

            ' BOT_LSP_Selection stores VehicleID as text, so the ID is quoted here. DESC ordering
            ' with TOP 1 picks the latest DatePerformed.
            Dim SQL As String = " SELECT TOP 1 * FROM BOT_LSP_Selection WHERE VehicleID = '{0}' ORDER BY DatePerformed DESC "
            SQL = String.Format(SQL, Vehicle.VehicleID)

            Dim dt = _DatabaseConnection.FillDataTable(SQL)
            If dt.Rows.Count = 1 Then
                oReturn = New LubeStickerItem
                ' AddDays and AddOdom hold the values InsertLubeStickerSelection stored from the
                ' same interval fields.
                oReturn.Interval.AddDays = dt.Rows(0).Item("AddDays")
                oReturn.Interval.AddOdometer = dt.Rows(0).Item("AddOdom")
                oReturn.Viscosity = Utilities.CheckDbNull(dt.Rows(0).Item("OilViscosity"), String.Empty)
                ' Rows saved before the OilType column existed hold a null there and are labelled
                ' "Custom Interval".
                oReturn.Interval.Description = Utilities.CheckDbNull(dt.Rows(0).Item("OilType"), "Custom Interval")
            End If

        End If

        Return oReturn

    End Function

    ''' <summary>
    ''' Nothing is saved unless the sticker has a work order with a vehicle whose ID is numeric.
    ''' DatePerformed is set by NOW(), and GetLubeStickerSelection orders by it.
    ''' </summary>
    Public Overrides Sub InsertLubeStickerSelection(LubeSticker As LubeStickerItem)

        If LubeSticker.WorkOrder IsNot Nothing AndAlso
           LubeSticker.WorkOrder.Vehicle IsNot Nothing AndAlso
           IsNumeric(LubeSticker.WorkOrder.Vehicle.VehicleID) Then

            Dim SQL As String = "INSERT INTO BOT_LSP_Selection (VehicleID, AddOdom, AddDays, OilViscosity, OilType, DatePerformed) VALUES (?, ?, ?, ?, ?, NOW())"
            Dim oCommand As New OdbcCommand(SQL)
            oCommand.Parameters.AddWithValue("@VehicleID", LubeSticker.WorkOrder.Vehicle.VehicleID)
            oCommand.Parameters.AddWithValue("@AddOdom", LubeSticker.Interval.AddOdometer)
            oCommand.Parameters.AddWithValue("@AddDays", LubeSticker.Interval.AddDays)
            oCommand.Parameters.AddWithValue("@OilViscosity", LubeSticker.Viscosity)
            oCommand.Parameters.AddWithValue("@OilType", LubeSticker.Interval.Description)
            _DatabaseConnection.Execute(oCommand)

        End If

    End Sub

    ''' <summary>
    ''' Counts appointments per calendar day from StartDate on, earliest day first. Days with no
    ''' appointments are left out.
    ''' </summary>
    Public Overrides Function GetAppointmentsCountByDate(StartDate As Date) As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of Date, Integer))


        ' Descripton
        ' This routine is used by the [[Schedule]] table in various Lube Sticker Pro screens

        Dim oReturn As New List(Of KeyValuePair(Of Date, Integer))

        Dim SQLTemplate As String = String.Empty
        ' DATEDIFF in days from 0, followed by DATEADD back onto 0, drops the time of day. So
        ' appointments at 09:00 and 14:00 on the same day group under that day at midnight with a
        ' count of 2.
        SQLTemplate += "  SELECT DATEADD('d',  DATEDIFF('d', 0, Schedule.sched),0) AS AppointmentDate, COUNT(Schedule.sched) As AppointmentCount"
        SQLTemplate += "  FROM Schedule"
        SQLTemplate += "  WHERE DATEADD('d',  DATEDIFF('d', 0, Schedule.sched),0) >= #{0}#"
        SQLTemplate += "  GROUP BY DATEADD('d',  DATEDIFF('d', 0, Schedule.sched),0)"
        SQLTemplate += "  ORDER BY DATEADD('d',  DATEDIFF('d', 0, Schedule.sched),0) ASC"

        ' The format drops StartDate's time, so the whole start day is included.
        Dim SQL As String = String.Format(SQLTemplate, StartDate.ToString("yyyy-MM-dd"))

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each drRow As DataRow In dt.Rows
            oReturn.Add(New KeyValuePair(Of Date, Integer)(drRow.Item("AppointmentDate"), drRow.Item("AppointmentCount")))
        Next

        Return oReturn

    End Function

    Public Overrides Function GetCalendars() As List(Of KeyValuePair(Of String, String))

        Return New List(Of KeyValuePair(Of String, String))

    End Function

    Public Overrides Sub UpdateAppointmentToConfirmed(Appointment As AppointmentItem)

    End Sub

#End Region

#End Region

#Region "Report Pro"

    Public Overrides Function GetReportProFileNames() As ReportProFileNameItem

        'not implemented
        Dim oReturn As ReportProFileNameItem


        Return oReturn

    End Function

    Public Overrides Function GetDatabaseConnectionSettings() As DatabaseConnectionSettings

        Return New DatabaseConnectionSettings("DB_USER_PLACEHOLDER", "DB_PASSWORD_PLACEHOLDER")

    End Function

    Public Overrides Function GetWorkOrderSignature(WorkOrder As WorkOrderItem) As SignatureItem

        'feature not available


        Dim oReturn As SignatureItem

        Return oReturn

    End Function


#Region "Coupons for Report Pro"

    Public Overrides Function GetCoupons(WorkOrder As WorkOrderItem) As System.Collections.Generic.List(Of CouponItem)

        'feature not available

        Dim oReturn As List(Of CouponItem)

        Return oReturn

    End Function

    Public Overrides Function GetCoupons() As System.Collections.Generic.List(Of CouponItem)

        'feature not available

        Dim oReturn As List(Of CouponItem)


        Return oReturn

    End Function

    Public Overrides Sub DeleteCoupon(Coupon As CouponItem)

        'feature not available

    End Sub

    Public Overrides Sub InsertCoupon(Coupon As CouponItem)
        ' feature not available
    End Sub

#End Region


#End Region

#Region "Graduated RalroVex Features"


    ''' <summary>
    ''' Open orders come from Status, dated by sched, and closed orders from History, dated by
    ''' dateposted. UNION ALL keeps rows from both tables, including any duplicates, and no ORDER BY
    ''' is applied.
    ''' </summary>
    Public Overrides Function GetWorkOrders(Customer As CustomerItem) As System.Collections.Generic.List(Of WorkOrderItem)

        Dim sSQL As String = String.Empty
        sSQL += "          SELECT Status.lineno AS OrderID, Status.Recno AS OrderNumber, Status.type AS OrderType, "
        sSQL += "                      Status.cust_ID AS CustomerID,  Customers.firstname, Customers.lastname, Customers.company, "
        sSQL += "                      Status.vehicle_ID AS VehicleID, Vehicle.Year AS VehicleYear, Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel,  odom_in As OdometerIn, odom_out as OdometerOut, sched as OrderDate  "
        sSQL += "          FROM (Status LEFT JOIN Customers ON Status.cust_ID = Customers.cust_ID) LEFT JOIN Vehicle ON Status.vehicle_ID = Vehicle.Vehicle_ID "
        sSQL += "          WHERE Status.cust_ID = {0} "
        sSQL += " UNION ALL"
        sSQL += "          SELECT History.lineno AS OrderID, History.Recno AS OrderNumber, History.type AS OrderType, "
        sSQL += "                      History.cust_ID AS CustomerID,  Customers.firstname, Customers.lastname, Customers.company, "
        sSQL += "                      History.vehicle_ID AS VehicleID, Vehicle.Year AS VehicleYear, Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel,  odom_in As OdometerIn, odom_out as OdometerOut, dateposted as OrderDate"
        sSQL += "          FROM (History LEFT JOIN Customers ON History.cust_ID = Customers.cust_ID) LEFT JOIN Vehicle ON History.vehicle_ID = Vehicle.Vehicle_ID "
        sSQL += "          WHERE History.cust_ID =  {0}   "

        ' The same customer ID fills both {0} placeholders, and Val turns a non-numeric ID into 0.
        sSQL = String.Format(sSQL, Val(Customer.CustomerID))
        Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(sSQL))

    End Function

    Public Overrides Function GetWorkOrders(SearchText As String) As System.Collections.Generic.List(Of WorkOrderItem)

        Dim sSQL As String = String.Empty
        sSQL += "          SELECT Status.lineno AS OrderID, Status.Recno AS OrderNumber, Status.type AS OrderType, "
        sSQL += "                      Status.cust_ID AS CustomerID,  Customers.firstname, Customers.lastname, Customers.company, "
        sSQL += "                      Status.vehicle_ID AS VehicleID, Vehicle.Year AS VehicleYear, Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel,  odom_in As OdometerIn, odom_out as OdometerOut, sched as OrderDate  "
        sSQL += "          FROM (Status LEFT JOIN Customers ON Status.cust_ID = Customers.cust_ID) LEFT JOIN Vehicle ON Status.vehicle_ID = Vehicle.Vehicle_ID "
        ' The search text may appear anywhere in the record number, line number, last name or
        ' company. CSTR lets the numeric columns be searched as text, so "12" finds order 4123.
        sSQL += "          WHERE CSTR(Status.Recno) LIKE  '%{0}%' OR  CSTR(Status.lineno) LIKE  '%{0}%' OR Customers.lastname LIKE  '%{0}%' OR Customers.company LIKE  '%{0}%'  "
        sSQL += " UNION ALL"
        sSQL += "          SELECT History.lineno AS OrderID, History.Recno AS OrderNumber, History.type AS OrderType, "
        sSQL += "                      History.cust_ID AS CustomerID,  Customers.firstname, Customers.lastname, Customers.company, "
        sSQL += "                      History.vehicle_ID AS VehicleID, Vehicle.Year AS VehicleYear, Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel,  odom_in As OdometerIn, odom_out as OdometerOut, dateposted as OrderDate"
        sSQL += "          FROM (History LEFT JOIN Customers ON History.cust_ID = Customers.cust_ID) LEFT JOIN Vehicle ON History.vehicle_ID = Vehicle.Vehicle_ID "
        sSQL += "          WHERE CSTR(History.Recno) LIKE  '%{0}%' OR  CSTR(History.lineno) LIKE  '%{0}%' OR Customers.lastname LIKE  '%{0}%' OR Customers.company LIKE  '%{0}%'  "

        ' One formatted value fills all eight {0} placeholders across both halves of the union.
        sSQL = String.Format(sSQL, Utilities.Parameter(SearchText))

        Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(sSQL))

    End Function

    ''' <summary>
    ''' Both GetWorkOrders overloads use this parser, with the same mapping as GetWorkOrder. Types
    ''' other than EST and RO become invoices, and null IDs from the LEFT JOINs leave Customer or
    ''' Vehicle unset.
    ''' </summary>
    Private Function ParseWorkOrdersDataTable(ByVal Results As DataTable) As List(Of WorkOrderItem)

        Dim oReturn As New List(Of WorkOrderItem)

        For Each dRow As DataRow In Results.Rows
            Dim oItem As New WorkOrderItem
            oItem.WorkOrderID = dRow.Item("OrderID")
            oItem.WorkOrderNumber = dRow.Item("OrderNumber")
            oItem.OdometerIn = dRow.Item("OdometerIn")
            oItem.OdometerOut = dRow.Item("OdometerOut")
            oItem.OrderDate = dRow.Item("OrderDate")

            Select Case dRow.Item("OrderType")

                Case "EST"
                    oItem.WorkOrderType = WorkOrderItem.OrderType.Estimate
                Case "RO"
                    oItem.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                Case Else
                    oItem.WorkOrderType = WorkOrderItem.OrderType.Invoice

            End Select

            If Not IsDBNull(dRow.Item("CustomerID")) AndAlso dRow.Item("CustomerID") > 0 Then
                Dim oCustomer As New CustomerItem
                oCustomer.CustomerID = dRow.Item("CustomerID")
                oCustomer.Company = Utilities.CheckDbNull(dRow.Item("company"), String.Empty)
                oCustomer.FirstName = Utilities.CheckDbNull(dRow.Item("firstname"), String.Empty)
                oCustomer.LastName = Utilities.CheckDbNull(dRow.Item("lastname"), String.Empty)
                oItem.Customer = oCustomer
            End If
            If Not IsDBNull(dRow.Item("VehicleID")) AndAlso dRow.Item("VehicleID") > 0 Then
                Dim oVehicle As New VehicleItem
                oVehicle.VehicleID = dRow.Item("VehicleID")
                oVehicle.Year = Utilities.CheckDbNull(dRow.Item("VehicleYear"), String.Empty)
                oVehicle.Make = Utilities.CheckDbNull(dRow.Item("VehicleMake"), String.Empty)
                oVehicle.Model = Utilities.CheckDbNull(dRow.Item("VehicleModel"), String.Empty)
                oItem.Vehicle = oVehicle
            End If

            oReturn.Add(oItem)

        Next

        Return oReturn

    End Function

    Public Overrides Sub UpdateWorkOrderOdometer(WorkOrder As WorkOrderItem)

        'not implemented
    End Sub

#End Region

#Region "Unsupported"
#Region "Inspections"

#Region "Inspection Templates"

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

#End Region

#Region "Inspection Points and Inspection Point Canned Jobs and Canned Items"

    Public Overrides Function GetInspectionPoints() As List(Of InspectionPointItem)

    End Function


    Public Overrides Sub DeleteInspectionPointCannedItem(CannedItem As InspectionCannedItem)


    End Sub

    Public Overrides Sub DeleteInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)


    End Sub

    Public Overrides Function GetInspectionPointCannedItems(MPIPointID As Integer) As List(Of InspectionCannedItem)

    End Function

    Public Overrides Function GetInspectionPointCannedJobs(MPIPointID As Integer) As List(Of CannedJobItem)
        'not implemented for this shop management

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

#End Region

#End Region
#Region "Welcome Station"

    Public Overrides Sub UpdateCustomer(Customer As CustomerItem)

        'not implemented
    End Sub

#Region "Popular Jobs"

    Public Overrides Function GetWelcomeStationPopularJobs() As List(Of CannedJobItem)


    End Function

    Public Overrides Sub DeleteWelcomeStationPopularJob(CannedJob As CannedJobItem)


    End Sub

#End Region

#Region "Upsells"

    Public Overrides Sub DeleteWelcomeStationUpsell(Upsell As UpsellItem)


    End Sub

    Public Overrides Function GetWelcomeStationUpsells() As List(Of UpsellItem)


    End Function

    Public Overrides Sub InsertWelcomeStationPopularJob(CannedJob As CannedJobItem)


    End Sub

    Public Overrides Sub InsertWelcomeStationUpsell(Upsell As UpsellItem)

        'not implemented
    End Sub

#End Region
#End Region

#End Region

#Region "Unimplemented"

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

        'this method is not available for this Shop Management System

    End Function


    Public Overrides Sub UpdateInspectionHeader(Inspection As InspectionItem)

        'Not available for this version

    End Sub

    Public Overrides Function GetInspectionScoreCard(MPIID As Integer) As ScoreCardItem

        'not avaliable for this version

    End Function

    Public Overrides Sub UpdateInspectionDetail(Point As InspectionPointItem)

        'This method is not available for this Shop Management System

    End Sub

    Public Overrides Sub DeleteInspectionDetailRecommendation(Point As InspectionPointItem)
        'This method is not available for this shop management version
    End Sub

    Public Overrides Function InsertInspectionDetailRecommendation(Point As InspectionPointItem, Recommendation As RecommendationItem) As RecommendationItem

        Return Nothing
        'This method is not available for this Shop Management System
    End Function

#End Region

    ''' <summary>
    ''' Returns a new flag object on every call. The flags are constants and do not read the
    ''' database.
    ''' </summary>
    Public Overrides Function IsFeatureAvailable() As IFeatureSet
        Return New FeatureSetMitchell59
    End Function
    ''' <summary>
    ''' Each property returns a constant, so changing what is offered for this database means
    ''' editing the returned value here.
    ''' </summary>
    Private Class FeatureSetMitchell59
        Implements IFeatureSet

        Public ReadOnly Property CloudClient() As Boolean Implements IFeatureSet.CloudClient
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property CoreSaveSettingsAsync As Boolean Implements IFeatureSet.CoreSaveSettingsAsync
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property LubeStickerAdvancedScheduling() As Boolean Implements IFeatureSet.LubeStickerAdvancedScheduling
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property LubeStickerRecommendations() As Boolean Implements IFeatureSet.LubeStickerRecommendations
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property MessageManagerDisplayPhoneLabels() As Boolean Implements IFeatureSet.MessageManagerDisplayPhoneLabels
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property MessageManagerIndividualChat() As Boolean Implements IFeatureSet.MessageManagerIndividualChat
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property MessageManagerQuickMessage() As Boolean Implements IFeatureSet.MessageManagerQuickMessage
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property MessageManagerStatusTracker() As Boolean Implements IFeatureSet.MessageManagerStatusTracker
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property MessageManagerSwitchPhoneNumber() As Boolean Implements IFeatureSet.MessageManagerSwitchPhoneNumber
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property MessageManagerTeamChat() As Boolean Implements IFeatureSet.MessageManagerTeamChat
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProCategoryTools() As Boolean Implements IFeatureSet.ReportProCategoryTools
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProCustomCommisionReport() As Boolean Implements IFeatureSet.ReportProCustomCommisionReport
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ReportProGoodyearTools() As Boolean Implements IFeatureSet.ReportProGoodyearTools
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProInspectionPublish() As Boolean Implements IFeatureSet.ReportProInspectionPublish
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ReportProInspectionReportCard() As Boolean Implements IFeatureSet.ReportProInspectionReportCard
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ReportProInspectionScoreCard() As Boolean Implements IFeatureSet.ReportProInspectionScoreCard
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ReportProPriceListImport() As Boolean Implements IFeatureSet.ReportProPriceListImport
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ReportProQueryBuilder() As Boolean Implements IFeatureSet.ReportProQueryBuilder
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ReportProRevisions() As Boolean Implements IFeatureSet.ReportProRevisions
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProVehicleHistoryMove() As Boolean Implements IFeatureSet.ReportProVehicleHistoryMove
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ReportProWorkFlowManager() As Boolean Implements IFeatureSet.ReportProWorkFlowManager
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property WelcomeStation() As Boolean Implements IFeatureSet.WelcomeStation
            Get
                Return False
            End Get
        End Property
    End Class

    Public Overrides Function GetMobileConfigInfo() As MobileConfigItem

        Return Nothing

    End Function

    Public Overrides Function CreateDatabaseConnection() As String

        ' The user picks one of the ODBC data sources listed by GetODBCs, and the dialog's result
        ' is returned as the connection choice.
        Return Dialogs.ShowListSelectDialog("Select the Shop Management ODBC Connection", Utilities.GetODBCs)

    End Function

    Public Overrides Sub PerformPostInstallSteps(InstallationInfo As InstallationInfoItem)

        Dim winfolder As String = Utilities.FormatPath(Environment.GetEnvironmentVariable("SystemRoot"))
        Dim InitFiles As New List(Of String)
        ' Every one of the four ini files that exists is updated. GetLastUsedPath, by contrast,
        ' stops at the first one it finds.
        InitFiles.AddRange({"sksm20.ini", "sksm10.ini", "series20.ini", "series10.ini"})
        For Each initfile As String In InitFiles

            Dim IniPath As String = winfolder & initfile

            If File.Exists(IniPath) Then

                ' Writes button1 under CLIENTDATA in each ini to point at bot_launcher.exe,
                ' overwriting any existing button1 value.
                INIHelper.Write(IniPath, "CLIENTDATA", "button1", "bot_launcher.exe, Pro Pack")
                ' The launcher is copied only when the ini names a WorkstationDirectory that
                ' exists and the application folder contains bot_launcher.exe.
                Dim WorkstationDirectory = Utilities.FormatPath(INIHelper.Read(IniPath, "Paths", "WorkstationDirectory", ""))
                If Directory.Exists(WorkstationDirectory) Then

                    If File.Exists(Utilities.AppPath & "bot_launcher.exe") Then
                        ' An existing bot_launcher.exe in the workstation folder is replaced.
                        File.Copy(Utilities.AppPath & "bot_launcher.exe", WorkstationDirectory & "bot_launcher.exe", True)
                    End If

                End If
            End If

        Next

    End Sub

    Friend Overrides Sub PerformPhoneHomeWeekly()
        'this feature is not used
    End Sub

    Public Overrides Function GetCloudPrint(LastDate As DateTime, ComputerName As String) As List(Of CloudPrintItem)

        Dim oReturn As New List(Of CloudPrintItem)

        ' Returns only rows stamped strictly after LastDate for this computer, newest first.
        ' Upper-casing both sides makes the name match case-insensitive. The 24-hour literal keeps
        ' seconds, so passing the last DateTimeStamp already seen does not return that row again.
        Dim SQL As String = "SELECT * FROM BOT_LSP_AutoPrint WHERE DateTimeStamp > #{0}# AND UCASE(ComputerName) = '{1}' ORDER BY DateTimeStamp DESC"
        SQL = String.Format(SQL, LastDate.ToString("yyyy-MM-dd HH:mm:ss"), Utilities.Parameter(ComputerName.ToUpper))

        Dim dt = _DatabaseConnection.FillDataTable(SQL)
        For Each dRow As DataRow In dt.Rows

            Dim item As New CloudPrintItem
            item.PrintType = dRow.Item("PrintType")
            item.VehicleID = dRow.Item("VehicleID")
            item.CurrentMiles = dRow.Item("CurrentMiles")
            item.SelectedInterval = dRow.Item("SelectedInterval")
            item.ComputerName = dRow.Item("ComputerName")
            item.DateTimeStamp = dRow.Item("DateTimeStamp")
            item.StickerData = Utilities.CheckDbNull(dRow.Item("StickerData"), String.Empty)

            oReturn.Add(item)
        Next

        Return oReturn

    End Function

    Public Overrides Function GetReviews() As List(Of ReviewItem)

        Return New List(Of ReviewItem)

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

        Return New List(Of TextMessageQueueItem)

    End Function

    Public Overrides Function GetStatusTrackerWorkOrders() As List(Of WorkOrderItem)

    End Function

    Public Overrides Function InsertTextMessageQueueItem(Queue As TextMessageQueueItem) As TextMessageQueueItem

    End Function

    Friend Overrides Sub PerformPhoneHomeDaily()
        ' not implemented
    End Sub

    ''' <summary>
    ''' Reads and writes 32-bit counters in the lastused.dat file, one counter per 4-byte slot. Each
    ''' Read and Write pair is tied to a fixed slot index.
    ''' </summary>
    Private Class LastUsedHelper

        Private _LastUsedFileAndPath As String = String.Empty

        Public Sub New()
            ' The path is resolved once per instance. If it is empty because no ini or data file
            ' was found, the FileStream constructor throws on the first read or write.
            _LastUsedFileAndPath = GetLastUsedPath()
        End Sub

        Public Function ReadCustomerID() As String
            Return LastUsedRead(0)
        End Function

        Public Sub WriteCustomerID(ByVal sNewValue As String)
            LastUsedWrite(0, sNewValue)
        End Sub

        Public Function ReadVehicleID() As String
            Return LastUsedRead(1)
        End Function

        Public Sub WriteVehicleID(ByVal sNewValue As String)
            LastUsedWrite(1, sNewValue)
        End Sub

        Public Function ReadScheduleID() As String
            Return LastUsedRead(11)
        End Function

        Public Sub WriteScheduleID(ByVal sNewValue As String)
            LastUsedWrite(11, sNewValue)
        End Sub

        Public Function ReadLineItemID() As String
            Return LastUsedRead(3)
        End Function

        Public Sub WriteLineItemID(ByVal sNewValue As String)
            LastUsedWrite(3, sNewValue)
        End Sub

        Public Function ReadOrderID() As String
            Return LastUsedRead(2)
        End Function

        Public Sub WriteOrderID(ByVal sNewValue As String)
            LastUsedWrite(2, sNewValue)
        End Sub

        Public Function ReadPaymentID() As String
            Return LastUsedRead(12)
        End Function

        Public Sub WritePaymentID(ByVal sNewValue As String)
            LastUsedWrite(12, sNewValue)
        End Sub

        Public Function ReadCannedJobID() As String
            Return LastUsedRead(10)
        End Function

        Public Sub WriteCannedJobID(ByVal sNewValue As String)
            LastUsedWrite(10, sNewValue)
        End Sub

        Public Function ReadPartID() As String
            Return LastUsedRead(6)
        End Function

        Public Sub WritePartID(ByVal sNewValue As String)
            LastUsedWrite(6, sNewValue)
        End Sub

        Public Function ReadPackageID() As String
            Return LastUsedRead(18)
        End Function

        Public Sub WritePackageID(ByVal sNewValue As String)
            LastUsedWrite(18, sNewValue)
        End Sub

        ''' <summary>
        ''' Turns a number into a string of iLength binary digits. The value is printed as 16 hex
        ''' digits and each digit is expanded to 4 bits, giving 64 bits, of which the last iLength
        ''' are kept. For example, 5 with length 8 gives "00000101".
        ''' </summary>
        Private Function ConvertLongToBinary(ByVal long_value As Long, ByVal iLength As Short) As String
            Dim sHex As String = long_value.ToString("X")
            sHex = New String("0"c, 16 - sHex.Length) & sHex
            Dim sReturn As String = ""
            Dim i As Integer
            For i = 0 To 15
                Dim iDigit As Integer = Integer.Parse(sHex.Substring(i, 1), Globalization.NumberStyles.HexNumber)
                Dim iMask As Integer = 8
                Dim sBits As String = ""
                Dim j As Integer
                For j = 0 To 3
                    If (iDigit And iMask) <> 0 Then
                        sBits &= "1"
                    Else
                        sBits &= "0"
                    End If
                    iMask \= 2
                Next
                sReturn &= sBits
            Next
            ' Bits above iLength are dropped, so the length must be large enough for the value.
            ' For example, 300 with length 8 keeps only "00101100", which is 44.
            sReturn = sReturn.Substring(sReturn.Length - iLength, iLength)
            Return sReturn
        End Function

        ''' <summary>
        ''' Reads a binary-digit string from its rightmost character, adding 2^(i-1) for each
        ''' non-zero digit, and returns the total as text. For example, "101" gives "5", and an
        ''' empty string gives "0".
        ''' </summary>
        Private Function ConvertBinaryToLong(ByVal bin_value As String) As String
            Dim dReturn As Double = 0
            Dim iPos As Integer = Len(bin_value)
            Dim iBit As Integer = 0
            Dim i As Integer = 0
            For i = 1 To iPos
                iBit = CInt(Val(Mid(bin_value, iPos, 1)))
                iPos -= 1
                If Not iBit = "0" Then
                    dReturn += 2 ^ (i - 1)
                End If
            Next
            Return CStr(dReturn)
        End Function

        ''' <summary>
        ''' Loads the whole file and groups the bytes into 4-byte slots, with byte 0 as the lowest.
        ''' For example, bytes 44, 1, 0, 0 in a slot read back as 300. iType must be a slot index
        ''' that exists in the file.
        ''' </summary>
        Public Function LastUsedRead(ByVal iType As Short) As String
            Dim fs As New FileStream(_LastUsedFileAndPath, FileMode.Open, FileAccess.Read)
            Dim bytes(CInt(fs.Length - 1)) As Byte
            fs.Read(bytes, 0, bytes.Length)
            fs.Close()
            fs.Dispose()

            Dim sValues(CInt(bytes.Length / 4 - 1)) As String
            Dim i As Short
            Dim iCount As Short
            Dim iIndex As Short
            For i = 0 To bytes.Length - 1
                ' Each byte's 8 bits go in front of the bits already gathered, so a slot stored
                ' lowest byte first becomes a bit string with the most significant byte first.
                sValues(iIndex) = ConvertLongToBinary(bytes(i), 8) & sValues(iIndex)
                iCount += 1
                If iCount = 4 Then
                    iCount = 0
                    iIndex += 1
                End If
            Next

            Return ConvertBinaryToLong(sValues(iType))
        End Function

        ''' <summary>
        ''' Rewrites one slot and saves the whole file again. sID is the slot index, converted from
        ''' text to a number, and the value must fit in 32 bits because higher bits are dropped. For
        ''' example, 300 becomes bytes 44, 1, 0, 0 at offsets sID*4 through sID*4+3.
        ''' </summary>
        Public Sub LastUsedWrite(ByVal sID As String, ByVal sNewValue As String)
            Dim fs As New FileStream(_LastUsedFileAndPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim bytes(CInt(fs.Length - 1)) As Byte
            fs.Read(bytes, 0, bytes.Length)
            fs.Close()
            fs.Dispose()

            sNewValue = ConvertLongToBinary(CLng(sNewValue), 32)
            sNewValue = New String("0"c, 32 - sNewValue.Length) & sNewValue

            Dim i As Short
            For i = 0 To 3
                ' i = 0 takes the last 8 characters (the low byte) and i = 3 the first 8, so the
                ' lowest byte lands at the lowest offset, matching LastUsedRead.
                Dim [sByte] As String = sNewValue.Substring(32 - (i + 1) * 8, 8)
                bytes(CInt(CDbl(sID) * 4 + i)) = CByte(ConvertBinaryToLong([sByte]))
            Next

            ' Truncate empties the file before the full byte array is written back, so the file
            ' keeps its length and the other slots keep their values.
            fs = New FileStream(_LastUsedFileAndPath, FileMode.Truncate, FileAccess.Write, FileShare.ReadWrite)
            fs.Write(bytes, 0, bytes.Length)
            fs.Close()
            fs.Dispose()
        End Sub

        ''' <summary>
        ''' The first of four ini names found in the Windows folder wins, checked in the order
        ''' shown. Its HostDirectory under Paths, plus mdb\lastused.dat, gives the counter file.
        ''' Returns an empty string when no ini exists or the counter file is missing.
        ''' </summary>
        Private Function GetLastUsedPath() As String
            Dim sReturn As String = String.Empty
            Dim winfolder As String = Utilities.FormatPath(Environment.GetEnvironmentVariable("SystemRoot"))
            Dim IniPath As String = String.Empty

            If File.Exists(winfolder & "sksm20.ini") Then
                IniPath = winfolder & "sksm20.ini"
            ElseIf File.Exists(winfolder & "sksm10.ini") Then
                IniPath = winfolder & "sksm10.ini"
            ElseIf File.Exists(winfolder & "series20.ini") Then
                IniPath = winfolder & "series20.ini"
            ElseIf File.Exists(winfolder & "series10.ini") Then
                IniPath = winfolder & "series10.ini"
            End If

            If IniPath <> String.Empty Then
                Dim LastUsedPath As String = Utilities.FormatPath(INIHelper.Read(IniPath, "Paths", "HostDirectory")) & "mdb\lastused.dat"
                If File.Exists(LastUsedPath) Then
                    sReturn = LastUsedPath
                End If
            End If

            Return sReturn
        End Function

    End Class

End Class
