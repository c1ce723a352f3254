Imports EvdaTo

''' <summary>
''' Needs stubs/ShopDatabase/setup.sh: the SQL Server stand-in (SqlServerProxy) on 127.0.0.1:14330 behind the SQL
''' Server backends' DSNs. The vendor's tables and rows, which the shop program would hold, are made by the tests.
''' </summary>
Public Class SqlServerStandInTests

    Private Shared ReadOnly Random As New Random()
    Private ReadOnly Id As Integer = Random.Next(100000, 999999)

    Private Shared Function Start(System As String, DSN As String, Optional Location As String = "") As ShopManagement
        IO.File.Delete(Utilities.AppPath & "config.ini")
        INIHelper.WriteConfig(System, DSN)
        If Location <> "" Then INIHelper.Write(Utilities.AppPath & "config.ini", "Config", "Location", Location)
        ShopManagement.DisposeInstance()
        Return ShopManagement.Instance
    End Function

    ''' <summary>CymeRio with the vendor's Customer, Vehicle and Appointment tables.</summary>
    Private Shared Function StartCymeRio() As ShopManagement
        Dim Shop As ShopManagement = Start("CymeRio Manage", "BOT_CYMERIO")
        CymeRioTables.Create(Connection(Shop, "BOT_CYMERIO"))
        Tables(Shop, "BOT_CYMERIO", "Vehicle (VehicleID int, CustomerID int, [Year] nvarchar(4), Make nvarchar(20), Model nvarchar(20), UnitNumber nvarchar(10), License nvarchar(10), Color nvarchar(10), Trans nvarchar(10), Engine nvarchar(10), VIN nvarchar(17))")
        Return Shop
    End Function

    ''' <summary>MaxxTraxx with the vendor's Customers, InvoiceHeader, Status and Employees tables.</summary>
    Private Shared Function StartMaxxTraxx() As ShopManagement
        Dim Shop As ShopManagement = Start("MaxxTraxx", "BOT_MAXXTRAXX")
        Tables(Shop, "BOT_MAXXTRAXX", "Customers (ID int, FirstName nvarchar(20), LastName nvarchar(20), SortName nvarchar(40))",
               "InvoiceHeader (ID int, InvNum int, CuID int, StaID int, IsPosted bit, InvoiceDate int)", "[Status] (ID int, [Description] nvarchar(40))", "Employees (ID int, CusID int)")
        Return Shop
    End Function

    ''' <summary>Runs the vendor's SQL on the started backend's database (a table that is there already stays).</summary>
    Private Shared Sub Vendor(Shop As ShopManagement, DSN As String, ParamArray Sql As String())
        For Each Statement As String In Sql
            Connection(Shop, DSN).Execute(Statement)
        Next
    End Sub

    Private Shared Function Connection(Shop As ShopManagement, DSN As String) As DatabaseConnectionManager
        Dim Settings As DatabaseConnectionSettings = Shop.GetDatabaseConnectionSettings
        Settings.DSN = DSN
        Return New DatabaseConnectionManager(Settings)
    End Function

    ''' <summary>Makes each vendor table "Name (column type, ...)", or adds the columns it lacks to one another test made.</summary>
    Private Shared Sub Tables(Shop As ShopManagement, DSN As String, ParamArray Definitions As String())
        For Each Definition As String In Definitions
            Dim Name As String = Definition.Substring(0, Definition.IndexOf(" ("))
            Vendor(Shop, DSN, "CREATE TABLE " & Definition)
            Dim Held As List(Of String) = Connection(Shop, DSN).FillList("SELECT column_name FROM information_schema.columns WHERE table_name = '" & Name.Trim("["c, "]"c) & "'")
            Vendor(Shop, DSN, Definition.Substring(Name.Length + 2, Definition.Length - Name.Length - 3).Split(","c).
                Where(Function(c) Not Held.Contains(c.Trim().Split(" "c)(0).Trim("["c, "]"c, """"c), StringComparer.OrdinalIgnoreCase)).
                Select(Function(c) "ALTER TABLE " & Name & " ADD " & c).ToArray())
        Next
    End Sub

    <Fact>
    Public Sub InstanceChecksTablesLoadsSettingsAndPhonesHomeWithoutReseeding()
        Dim shop As ShopManagement = StartCymeRio()
        Assert.IsType(Of ShopManagementCymeRio)(shop)
        Assert.Equal(Date.Now.ToString("yyyy-MM-dd"), shop.Settings("BOT.General.DailyLastDate"))
        Dim templates As Integer = shop.GetTextMessageTemplates().Count
        Assert.True(templates >= 12)

        shop = StartCymeRio()
        Assert.Equal(templates, shop.GetTextMessageTemplates().Count)
        Assert.Equal(Date.Now.ToString("yyyy-MM-dd"), shop.Settings("BOT.General.WeeklyLastDate"))
    End Sub

    <Fact>
    Public Sub GetCustomersFromPhoneFindsTheCustomerWithThatNumber()
        Dim shop As ShopManagement = StartCymeRio()
        Dim digits As String = "555" & New Random().Next(1000000, 9999999).ToString()
        Dim stored As String = "(" & digits.Substring(0, 3) & ") " & digits.Substring(3, 3) & "-" & digits.Substring(6)
        Vendor(shop, "BOT_CYMERIO", "INSERT INTO dbo.Customer (NameFirst, NameLast, Zip, Cell) VALUES ('Ada', 'Brake', '12345', '" & stored & "')")

        Dim customers As List(Of CustomerItem) = shop.GetCustomersFromPhone(New PhoneNumberItem(digits), False)

        Assert.Equal("Ada", Assert.Single(customers).FirstName)
        Assert.Equal("  12345", customers(0).Zip)
    End Sub

    ' --- The backends' own T-SQL through the stand-in ---

    <Fact>
    Public Sub CymeRioGetVehiclesReadsTheNumberColumns()
        Dim Shop As ShopManagement = StartCymeRio()
        Vendor(Shop, "BOT_CYMERIO", "INSERT INTO Vehicle (VehicleID, CustomerID, [Year], Make) VALUES (" & Id & ", " & Id & ", '2019', 'FORD')")
        Dim Vehicle As VehicleItem = Assert.Single(Shop.GetVehicles(New VehicleSearchParameters With {.CustomerId = Id.ToString}))
        Assert.Equal("2019 FORD", Vehicle.Year & " " & Vehicle.Make)
    End Sub

    <Fact>
    Public Sub CymeRioGetAppointmentsCountsTheScheduledHours()
        Dim Shop As ShopManagement = StartCymeRio()
        Dim Today As String = Date.Today.ToString("yyyy-MM-dd")
        Vendor(Shop, "BOT_CYMERIO", "INSERT INTO Appointment (AppointmentID, JobName, AppointmentDate, StartTime, EndTime, Deleted) VALUES (" & Id & ", 'BRAKES " & Id & "', '" & Today & "', '" & Today & " 10:00', '" & Today & " 11:30', 0)")
        Assert.Equal(1.5D, Assert.Single(Shop.GetAppointments(Date.Today, Date.Today).Where(Function(a) a.Note = "BRAKES " & Id)).Hours)
    End Sub

    ''' <summary>
    ''' Runs Check on CymeRio's open orders (ERC) and posted ones (ERCHistory), with the columns the order queries read,
    ''' holding one order of each for the customer Id; removes them after, as other tests count the orders of a date range.
    ''' </summary>
    Private Sub WithCymeRioOrders(OpenOrder As String, PostedOrder As String, Check As Action(Of ShopManagement))
        Dim Shop As ShopManagement = StartCymeRio()
        Tables(Shop, "BOT_CYMERIO", "ERC (ERCID int, CustomerID int, CreateDate datetime, Total decimal(9,2))",
               "ERCHistory (ERCID int, EstimateNumber nvarchar(10), RONumber nvarchar(10), CustomerID int, VehicleID int, MileageIn int, MileageOut int, ERCType nvarchar(10), CreateDate datetime, PostedDate datetime, Total decimal(9,2))")
        Try
            Vendor(Shop, "BOT_CYMERIO", "INSERT INTO ERC (ERCID, EstimateNumber, CustomerID, ERCType, CreateDate, Total) VALUES (" & Id & ", 'E" & Id & "', " & Id & ", 85, " & OpenOrder & ")",
                   "INSERT INTO ERCHistory (ERCID, RONumber, CustomerID, ERCType, CreateDate, PostedDate, Total) VALUES (" & Id + 1 & ", 'R" & Id & "', " & Id & ", 'ROI', " & PostedOrder & ")")
            Check(Shop)
        Finally
            Vendor(Shop, "BOT_CYMERIO", "DELETE FROM ERC WHERE CustomerID = " & Id, "DELETE FROM ERCHistory WHERE CustomerID = " & Id)
        End Try
    End Sub

    <Fact>
    Public Sub CymeRioGetWorkOrdersFindsTheDaysOpenOrderAndItsLastMinuteInvoice()
        Dim Today As String = Date.Today.ToString("yyyy-MM-dd")
        WithCymeRioOrders("'" & Today & " 10:00', NULL", "NULL, '" & Today & " 23:59:30', NULL",
                          Sub(Shop)
                              Dim Numbers = Shop.GetWorkOrders(Date.Today, Date.Today).Where(Function(o) o.Customer IsNot Nothing AndAlso o.Customer.CustomerID = Id.ToString).Select(Function(o) o.WorkOrderNumber)
                              Assert.Equal({"E" & Id, "R" & Id}, Numbers.OrderBy(Function(n) n).ToArray())
                          End Sub)
    End Sub

    <Fact>
    Public Sub CymeRioExtendedStatsCountOpenAndPostedOrdersOnce()
        Dim Today As String = Date.Today.ToString("yyyy-MM-dd")
        WithCymeRioOrders("'" & Today & " 09:00', 100", "'" & Today & " 08:00', '" & Today & " 08:30', 50",
                          Sub(Shop)
                              Dim Stats As CustomerExtendedStatsItem = Shop.GetCustomerExtendedStats(New CustomerItem(Id.ToString))
                              Assert.Equal(150D, Stats.TotalSpent)
                              Assert.Equal(2, Stats.TotalVisits)
                          End Sub)
    End Sub

    <Fact>
    Public Sub CymeRioExtendedStatsAverageEveryOrderAlike()
        Dim Today As String = Date.Today.ToString("yyyy-MM-dd")
        WithCymeRioOrders("'" & Today & " 09:00', 100", "'" & Today & " 08:00', '" & Today & " 08:30', 50",
                          Sub(Shop)
                              Vendor(Shop, "BOT_CYMERIO", "INSERT INTO ERCHistory (ERCID, CustomerID, PostedDate, Total) VALUES (" & Id + 2 & ", " & Id & ", '" & Today & " 08:45', 30)")
                              Assert.Equal(60D, Shop.GetCustomerExtendedStats(New CustomerItem(Id.ToString)).AverageSpent)
                          End Sub)
    End Sub

    <Fact>
    Public Sub CustomerSearchIgnoresCase()
        Dim Shop As ShopManagement = StartCymeRio()
        Vendor(Shop, "BOT_CYMERIO", "INSERT INTO Customer (NameFirst, NameLast) VALUES ('ADA', 'DRUM" & Id & "')")
        Assert.Equal("ADA", Assert.Single(Shop.GetCustomers("drum" & Id)).FirstName)
    End Sub

    <Fact>
    Public Sub ROWriterSqlListsTheWorkInProgress()
        Dim Shop As ShopManagement = Start("RO Writer SQL (2.x)", "BOT_ROWSQL")
        Dim Columns As String = "RO_NO int, CUST_NO nvarchar(10), VEH_NO nvarchar(10), MILAGE nvarchar(10), MileageIn nvarchar(10), RODATE datetime, Status nvarchar(1), REC_Status int, COMMENTS nvarchar(50), " &
            String.Join(", ", "Hours Total Tax DISCOUNTS SUPPLIES NTX_PARTS TAX_PARTS NTX_LABOR TAX_LABOR NTX_SUBLET TAX_SUBLET CRD_CRG CASH ""CHECK"" CREDIT_CRD CHARGE ADVANCE".Split(" "c).Select(Function(c) c & " money"))
        Tables(Shop, "BOT_ROWSQL", "RO (" & Columns & ")", "ERO (" & Columns & ")", "Customer (CUST_NO nvarchar(10), BNAME nvarchar(40), FNAME nvarchar(20), LNAME nvarchar(20))",
               "Vehicle (VEH_NO nvarchar(10), [Year] nvarchar(4), Make nvarchar(20), Model nvarchar(20))")
        Vendor(Shop, "BOT_ROWSQL", "INSERT INTO RO (RO_NO, CUST_NO, MILAGE, Status, REC_Status) VALUES (" & Id & ", 'C" & Id & "', '', 'O', 1)")
        Dim Order As WorkOrderItem = Assert.Single(Shop.GetWorkInProgress().Where(Function(w) w.WorkOrderID = Id.ToString))
        Assert.Equal("C" & Id, Order.Customer.CustomerID)
    End Sub

    <Fact>
    Public Sub VastFindsTheCustomerByPhoneAndTheShop()
        Dim Location As String = (Id Mod 9000 + 1000).ToString    ' Vast's SharedSettings keep four characters
        Dim Shop As ShopManagement = Start("Vast", "BOT_VAST", Location)
        Dim Phone As String = "555" & Id & "1"
        Tables(Shop, "BOT_VAST", "CUSTOMER (CUSTOMER_NUMBER int, FIRST_NAME nvarchar(20), LAST_NAME nvarchar(20), EMAILADDRESS nvarchar(40), ADDRESS nvarchar(40), CITY nvarchar(20), STATE nvarchar(2), ZIPCODE nvarchar(10), " &
                   "DAY_AREA_CODE nvarchar(3), DAY_THREE nvarchar(3), DAY_FOUR nvarchar(4), NIGHT_AREA_CODE nvarchar(3), NIGHT_THREE nvarchar(3), NIGHT_FOUR nvarchar(4), OTHER_AREA_CODE nvarchar(3), OTHER_THREE nvarchar(3), OTHER_FOUR nvarchar(4))",
               "COMPANY (COMPANY_NUMBER nvarchar(10), NAME nvarchar(40), ADDRESS nvarchar(40), CITY nvarchar(20), STATE nvarchar(2), ZIP_CODE nvarchar(10), AREA_CODE nvarchar(3), PHONE_NUMBER nvarchar(3), PHONE_NUMBER2 nvarchar(4))")
        Vendor(Shop, "BOT_VAST", "INSERT INTO CUSTOMER (CUSTOMER_NUMBER, FIRST_NAME, DAY_AREA_CODE, DAY_THREE, DAY_FOUR) VALUES (" & Id & ", 'ADA', '555', '" & Phone.Substring(3, 3) & "', '" & Phone.Substring(6) & "')",
               "DELETE FROM COMPANY WHERE COMPANY_NUMBER = '" & Location & "'",
               "INSERT INTO COMPANY (COMPANY_NUMBER, NAME, ADDRESS, CITY, STATE, ZIP_CODE, AREA_CODE, PHONE_NUMBER, PHONE_NUMBER2) VALUES ('" & Location & "', 'AKRON AUTO', '12 MAIN ST', 'AKRON', 'OH', '44101', '555', '010', '0100')")
        Dim Customer As CustomerItem = Assert.Single(Shop.GetCustomersFromPhone(New PhoneNumberItem(Phone), False))
        Assert.Equal("ADA", Customer.FirstName)
        Assert.Equal(Phone, Shop.GetCustomerPhones(Customer).Single(Function(p) p.PhoneType = "Work").PhoneNumber)
        Assert.Equal("5550100100", Shop.GetShop().Phone)
        Assert.Contains(Shop.GetShops(), Function(s) s.LocationID = Location)
    End Sub

    <Fact>
    Public Sub VastCouponsOfAWorkOrderFollowTheCustomersDeclinedWork()
        Dim Shop As ShopManagement = Start("Vast", "BOT_VAST", (Id Mod 9000 + 1000).ToString)
        Tables(Shop, "BOT_VAST", "HISTHDR (ESTIMATE_NUMBER int, CUSTOMER_NUMBER varchar(10), CAR_NUMBER float)", "HISTLINE (ESTIMATE_NUMBER int, Class int, DECLINED bit)", "Class (Class int, [DESCRIPTION] nvarchar(40))")
        ' The customer's car has another number than the customer.
        Vendor(Shop, "BOT_VAST", "INSERT INTO HISTHDR (ESTIMATE_NUMBER, CUSTOMER_NUMBER, CAR_NUMBER) VALUES (" & Id & ", '" & Id & "', " & Id + 1 & ")",
               "INSERT INTO HISTLINE (ESTIMATE_NUMBER, Class, DECLINED) VALUES (" & Id & ", " & Id & ", 1)", "INSERT INTO Class (Class, [DESCRIPTION]) VALUES (" & Id & ", 'BRAKES')")
        Shop.InsertCoupon(New CouponItem("", "BRAKE DEAL " & Id, "", "", Id.ToString, ""))
        Dim Order As New WorkOrderItem(Id.ToString) With {.Customer = New CustomerItem(Id.ToString)}
        Assert.Equal("BRAKE DEAL " & Id, Assert.Single(Shop.GetCoupons(Order)).Title)
    End Sub

    <Fact>
    Public Sub SelratixFindsEveryMemberWithThatNumberAndOnlyTheMembersPhones()
        Dim Shop As ShopManagement = Start("Selratix TireWorks HD", "BOT_SELRATIX", "1")
        Tables(Shop, "BOT_SELRATIX", "Contact (ContactId int, ContactTypeId nvarchar(20), ContactData nvarchar(50), PhoneType nvarchar(20), PhoneExtension nvarchar(10))",
               "ContactCustomerMemberXref (ContactId int, CompanyId int, CustomerId int, CustomerMemberId int)",
               "CustomerMember (UniqueId uniqueidentifier, CompanyId int, CustomerId int, CustomerMemberId int, NameFirst nvarchar(20), NameLast nvarchar(20))",
               "Customer (CompanyId int, CustomerId int, CompanyName nvarchar(40))",
               "CustomerAddress (CustomerId int, CustomerAddressId nvarchar(10), Address1 nvarchar(40), Address2 nvarchar(40), City nvarchar(20), [State] nvarchar(2), Zipcode nvarchar(10))")
        ' Two members of one customer: ADA's cell and BO's home share a number, BO also has a work phone.
        Dim Phone As String = "555" & Id & "2"
        Vendor(Shop, "BOT_SELRATIX", "INSERT INTO Customer (CompanyId, CustomerId, CompanyName) VALUES (1, " & Id & ", '')",
               "INSERT INTO CustomerMember (UniqueId, CompanyId, CustomerId, CustomerMemberId, NameFirst, NameLast) VALUES ('" & Guid.NewGuid().ToString & "', 1, " & Id & ", 1, 'ADA', 'TREAD'), ('" & Guid.NewGuid().ToString & "', 1, " & Id & ", 2, 'BO', 'TREAD')",
               "INSERT INTO Contact (ContactId, ContactTypeId, ContactData, PhoneType) VALUES (" & Id & "1, 'Phone', '" & Phone & "', 'Cell'), (" & Id & "2, 'Phone', '" & Phone & "', 'Home'), (" & Id & "3, 'Phone', '5550100003', 'Work')",
               "INSERT INTO ContactCustomerMemberXref (ContactId, CompanyId, CustomerId, CustomerMemberId) VALUES (" & Id & "1, 1, " & Id & ", 1), (" & Id & "2, 1, " & Id & ", 2), (" & Id & "3, 1, " & Id & ", 2)")
        Dim Customers As List(Of CustomerItem) = Shop.GetCustomersFromPhone(New PhoneNumberItem(Phone), False)
        Assert.Equal({"ADA", "BO"}, Customers.Select(Function(c) c.FirstName).OrderBy(Function(n) n))
        Dim Ada As CustomerItem = Customers.Single(Function(c) c.FirstName = "ADA")
        Assert.Equal("Cell", Assert.Single(Shop.GetCustomerPhones(Ada)).PhoneType)
    End Sub

    <Fact>
    Public Sub MaxxTraxxStatusTrackerListsTheStatusChange()
        Dim Shop As ShopManagement = StartMaxxTraxx()
        ' The last row stands for the one the backend's trigger on InvoiceHeader writes on SQL Server.
        Vendor(Shop, "BOT_MAXXTRAXX", "INSERT INTO [Status] (ID, [Description]) VALUES (" & Id & ", 'WAITING ON PARTS')",
               "INSERT INTO InvoiceHeader (ID, InvNum, StaID) VALUES (" & Id & ", 7" & Id & ", " & Id & ")",
               "INSERT INTO BOT_RepairOrderStatus (RepairOrderID, StatusID) VALUES (" & Id & ", " & Id & ")")
        Dim Status As WorkOrderStatusItem = Assert.Single(Shop.GetStatusTrackerItems().Where(Function(s) s.WorkOrderId = Id.ToString))
        Assert.Equal("Order #7" & Id & " WAITING ON PARTS", Status.WorkOrderNumber & " " & Status.StatusText)
    End Sub

    <Fact>
    Public Sub MaxxTraxxQueuesAReviewRequestForAPostedInvoice()
        Dim Shop As ShopManagement = StartMaxxTraxx()
        ' InvoiceDate holds MaxxTraxx's day number, counted from 1800-12-28.
        Vendor(Shop, "BOT_MAXXTRAXX", "INSERT INTO Customers (ID, SortName) VALUES (" & Id & ", 'CLUTCH, BO')",
               "INSERT INTO InvoiceHeader (ID, CuID, StaID, IsPosted, InvoiceDate) VALUES (" & Id & ", " & Id & ", -2, 1, " & (Date.Today - New Date(1800, 12, 28)).Days & ")")
        Shop.InsertTextMessageQueueReviewRequests()
        Assert.Equal("CLUTCH, BO", Assert.Single(Shop.GetTextMessageQueueItems().Where(Function(q) q.Customer.CustomerID = Id.ToString)).ContactName)
    End Sub

    <Fact>
    Public Sub VastQueuesOneReviewRequestForACustomerWithTwoInvoices()
        Dim Location As String = (Id Mod 9000 + 1000).ToString
        Dim Shop As ShopManagement = Start("Vast", "BOT_VAST", Location)
        Tables(Shop, "BOT_VAST", "HISTHDR (CUSTOMER_NUMBER nvarchar(10), FIRST_NAME nvarchar(20), LAST_NAME nvarchar(20), COMPANY nvarchar(10), PHONE_QUOTE bit, QUICK_QUOTE bit, INVOICE_DATE datetime)")
        Dim Invoice As String = "('" & Id & "', 'ADA', 'BRAKE', '" & Location & "', 0, 0, '" & Date.Today.AddDays(-1).ToString("yyyy-MM-dd") & "')"
        Vendor(Shop, "BOT_VAST", "INSERT INTO HISTHDR (CUSTOMER_NUMBER, FIRST_NAME, LAST_NAME, COMPANY, PHONE_QUOTE, QUICK_QUOTE, INVOICE_DATE) VALUES " & Invoice & ", " & Invoice)
        Shop.InsertTextMessageQueueReviewRequests()
        Assert.Equal("ADA BRAKE", Assert.Single(Shop.GetTextMessageQueueItems().Where(Function(q) q.Customer.CustomerID = Id.ToString)).ContactName)
    End Sub

    <Fact>
    Public Sub VastSavesTheReviewSummaryAndThenUpdatesIt()
        Dim Shop As ShopManagement = Start("Vast", "BOT_VAST", "0" & (Id Mod 900 + 100))
        For Each Total As Integer In {3, 4}
            Shop.InsertOrUpdateReviewSummary(New ReviewItem With {.Source = ReviewItem.ReviewSource.Google, .AverageRating = 4.5D, .TotalRatings = Total})
        Next
        Assert.Equal(4, Assert.Single(Shop.GetReviews()).TotalRatings)
    End Sub

    <Fact>
    Public Sub MitchellSEPhoneCallsCoverTheWholeLastDay()
        Dim Shop As ShopManagement = Start("Mitchell/ShopKey TeamWorks SE", "BOT_M1SK")
        Dim Day As Date = New Date(2001, 1, 1).AddDays(Id Mod 3000)
        Shop.InsertPhoneCall(New PhoneCallItem With {.CallDate = Day.AddSeconds(86370), .CallName = "LATE " & Id, .PhoneNum = "555" & Id & "0"})
        Assert.Single(Shop.GetPhoneCalls(Day, Day, Nothing, 0).Where(Function(c) c.CallName = "LATE " & Id))
    End Sub

    <Fact>
    Public Sub MitchellSEStatusTrackerListsALaterChangeInTheSameSecond()
        Dim Shop As ShopManagement = Start("Mitchell/ShopKey TeamWorks SE", "BOT_M1SK")
        Dim Second As String = Date.Now.AddSeconds(-5).ToString("yyyy-MM-dd HH:mm:ss")
        ' The backend's own CREATE of SM.BOT_RepairOrderStatus (ON [PRIMARY], ADD DEFAULT ... FOR) does not pass the stand-in.
        Tables(Shop, "BOT_M1SK", "SM.RepairOrder (RepairOrderID int)", "SM.RecordNumber (RecordNumberID int, RepairOrderId int)",
               "SM.BOT_RepairOrderStatus (RepairOrderID int, StatusDescription nvarchar(21), DateTimeStamp datetime)")
        Vendor(Shop, "BOT_M1SK", "INSERT INTO SM.RepairOrder (RepairOrderID) VALUES (" & Id & ")",
               "INSERT INTO SM.BOT_RepairOrderStatus (RepairOrderID, StatusDescription, DateTimeStamp) VALUES (" & Id & ", 'WAITING', '" & Second & ".200')")
        Assert.Equal("WAITING", Assert.Single(Shop.GetStatusTrackerItems().Where(Function(s) s.WorkOrderId = Id.ToString)).StatusText)
        Vendor(Shop, "BOT_M1SK", "INSERT INTO SM.BOT_RepairOrderStatus (RepairOrderID, StatusDescription, DateTimeStamp) VALUES (" & Id & ", 'DONE', '" & Second & ".600')")
        Assert.Equal("DONE", Assert.Single(Shop.GetStatusTrackerItems().Where(Function(s) s.WorkOrderId = Id.ToString)).StatusText)
    End Sub

    <Fact>
    Public Sub MaxxTraxxTeamChatShowsTheMessage()
        Dim Shop As ShopManagement = StartMaxxTraxx()
        Vendor(Shop, "BOT_MAXXTRAXX", "INSERT INTO Customers (ID, FirstName, LastName) VALUES (" & Id & ", 'ADA', 'BRAKE')", "INSERT INTO Employees (ID, CusID) VALUES (" & Id & ", " & Id & ")")
        Shop.InsertTeamChat(New TeamChatItem(New EmployeeItem(Id.ToString), Nothing, "BAY " & Id & " IS FREE"))
        Assert.Contains("ADA BRAKE: </b></font><font face='Calibri'  color='#000000'>BAY " & Id & " IS FREE", Shop.GetTeamChat(New EmployeeItem(Id.ToString), Nothing))
    End Sub

    <Fact>
    Public Sub MaxxTraxxTeamChatShowsAMessageFromASenderWithoutAnEmployeeRow()
        Dim Shop As ShopManagement = StartMaxxTraxx()
        Shop.InsertTeamChat(New TeamChatItem(New EmployeeItem((Id + 1).ToString), Nothing, "LIFT " & Id & " IS FREE"))
        Assert.Contains("LIFT " & Id & " IS FREE", Shop.GetTeamChat(New EmployeeItem(Id.ToString), Nothing))
    End Sub

End Class
