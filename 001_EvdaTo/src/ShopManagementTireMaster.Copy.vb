Imports Newtonsoft.Json
Imports System.Web

Partial Public Class ShopManagementTireMaster
    Inherits ShopManagement

    Public Overrides Function GetBlackOutDates() As List(Of Date)
        Dim ReturnList As New List(Of Date)
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT BlackOutDate FROM [BOT_LSP_BlackOut] WHERE LocationID = '{0}' ORDER BY BlackOutDate", GetLocationID()))
        For Each Row As DataRow In Results.Rows
            ReturnList.Add(CDate(Row("BlackOutDate")))
        Next
        Return ReturnList
    End Function
    Public Overrides Function GetBotDbVersion() As Integer
        Return _DatabaseConnection.Scalar("SELECT TOP 1 VersionNumber FROM BOT_DbVersion ORDER BY VersionNumber DESC")
    End Function
    Public Overrides Function GetCannedJobs() As List(Of CannedJobItem)
        Dim SQL As String = String.Empty
        SQL = SQL & " SELECT SUB AS CannedJobID, DESCR  FROM ADDONHDR ORDER BY DESCR"
        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function
    Public Overrides Function GetCannedJobs(WorkOrder As WorkOrderItem) As List(Of CannedJobItem)
        Return New List(Of CannedJobItem)
    End Function
    Private Function ParseCannedJobsDataTable(Results As DataTable) As List(Of CannedJobItem)
        Dim ReturnList As New List(Of CannedJobItem)

        For Each Row As DataRow In Results.Rows
            Dim NewItem As New CannedJobItem
            NewItem.CannedJobID = Row("CannedJobID")
            NewItem.Name = Row("DESCR")
            NewItem.DisplayName = NewItem.Name
            ReturnList.Add(NewItem)
        Next
        Return ReturnList
    End Function
    Public Overrides Function GetCategories() As List(Of KeyValuePair(Of String, String))
        Return _DatabaseConnection.FillKeyValuePairList("SELECT CAT, NAME FROM INVCAT WHERE Active = 1 AND CatType = 0 AND [Name] IS NOT NULL ORDER BY NAME")
    End Function
    Public Overrides Function GetCustomer(Customer As CustomerItem) As CustomerItem
        Dim ReturnItem As CustomerItem = Nothing
        If IsNumeric(Customer.CustomerID) Then
            Dim SQL As String = String.Empty
            SQL = SQL & " 	DECLARE @CustomerID int"
            SQL = SQL & " 	DECLARE @EmailAddress nvarchar(255)"
            SQL = SQL & " 	SET @CustomerID = '{0}' "
            SQL = SQL & " 	SET @EmailAddress = (SELECT TOP 1 CNumber FROM  CustContact WHERE EFLAG = 1 AND CUCD = @CustomerID AND SITENO = '{1}')"
            SQL = SQL & " 	SELECT Customer.CUCD AS CustomerID, COALESCE(CUSTOMER.NAME, '') AS CustomerName, COALESCE(Customer.ADDRESS1, '') AS Address, COALESCE(CUSTOMER.CITY, '') AS City, "
            SQL = SQL & " 		COALESCE(Customer.STATE, '') AS State, COALESCE(Customer.ZIP, '') AS Zip, COALESCE(@EmailAddress, '') AS Email"
            SQL = SQL & " 	FROM CUSTOMER"
            SQL = SQL & " 	WHERE CUSTOMER.CUCD = @CustomerID AND SITENO = '{1}' "

            SQL = String.Format(SQL, Utilities.Parameter(Customer.CustomerID), Utilities.Parameter(Customer.LocationID))
            Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
            If Results.Rows.Count = 1 Then
                Dim Row As DataRow = Results.Rows(0)
                ReturnItem = New CustomerItem()
                ReturnItem.CustomerID = Customer.CustomerID
                ReturnItem.LocationID = Customer.LocationID
                ReturnItem.FullName = Row("CustomerName")
                ReturnItem.Address = Row("Address")
                ReturnItem.City = Row("City")
                ReturnItem.State = Row("State")
                ReturnItem.Zip = Row("Zip")
                ReturnItem.Email = Row("Email")

            End If
        End If
        Return ReturnItem
    End Function

    Public Overrides Function GetCustomersFromPhone(PhoneNumber As PhoneNumberItem, LimitToFirstFound As Boolean) As System.Collections.Generic.List(Of CustomerItem)
        Dim ReturnList As New List(Of CustomerItem)
        PhoneNumber.PhoneNumber = Utilities.RemoveNonNumeric(PhoneNumber.PhoneNumber)
        If PhoneNumber.PhoneNumber.Length = 10 Then
            Dim SQL As String = String.Empty
            SQL = SQL & "     SELECT  CUCD, CUCD_S"
            SQL = SQL & "     FROM CustContact"
            SQL = SQL & "     WHERE Active = 1 AND    "
            SQL = SQL & "     		(REPLACE(REPLACE(REPLACE(REPLACE(CNumber, '-', ''), '(', ''), ')', ''), ' ', '') = '{0}')"
            SQL = String.Format(SQL, PhoneNumber.PhoneNumber)

            Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, PhoneNumber.PhoneNumber.toParam))
            For Each Row As DataRow In Results.Rows
                ReturnList.Add(GetCustomer(New CustomerItem(Row("CUCD"), Row("CUCD_S"))))
                If LimitToFirstFound Then Exit For
            Next
        End If
        Return ReturnList
    End Function

    Public Overrides Function GetCustomerFromVehicle(Vehicle As VehicleItem) As CustomerItem
        Dim Customer As CustomerItem = Nothing
        If Not Vehicle Is Nothing Then
            Dim SQL As String = String.Empty
            SQL = SQL & "     SELECT TOP 1 CUCD, CUCD_S"
            SQL = SQL & "     FROM VEHICLE"
            SQL = SQL & "     WHERE VEHICLE.VHNO = '{0}' AND SiteNO = '{1}' "
            SQL = String.Format(SQL, Utilities.Parameter(Vehicle.VehicleID), Utilities.Parameter(Vehicle.LocationID))
            Dim Row As DataRow = _DatabaseConnection.FillDataRow(SQL)
            If Not Row Is Nothing Then
                Customer = New CustomerItem()
                Customer.CustomerID = Row("CUCD")
                Customer.LocationID = Row("CUCD_S")
                Customer = GetCustomer(Customer)
            End If
        End If
        Return Customer
    End Function
    Public Overrides Function GetCustomerPhones(Customer As CustomerItem) As List(Of PhoneNumberItem)
        Dim ReturnList As New List(Of PhoneNumberItem)
        Dim SQL As String = String.Empty
        SQL = SQL & " SELECT CustContact.ContactID AS PhoneID, CustContact.CNumber AS PhoneNumber, ISNULL(CustContact.ConName, '') AS Extension,"
        SQL = SQL & " 			CustConType.CNAME AS PhoneType, TFlag AS IsText"
        SQL = SQL & " FROM CUSTOMER INNER JOIN"
        SQL = SQL & " 		CustContact ON Customer.CUCD = CustContact.CUCD AND Customer.SITENO = CustContact.CUCD_S INNER JOIN"
        SQL = SQL & " 		CustConType ON CustContact.ConTypeID = CustConType.ConTypeID  "
        SQL = SQL & " WHERE Customer.CUCD = '{0}' AND CUstomer.SITENO = '{1}' AND CustContact.Active = 1 "
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, Utilities.Parameter(Customer.CustomerID), Utilities.Parameter(Customer.LocationID)))
        For Each Row As DataRow In Results.Rows
            Dim Phone As New PhoneNumberItem
            Phone.PhoneNumber = Utilities.RemoveNonNumeric(Row("PhoneNumber"))
            If Phone.PhoneNumber.Length = 10 Then
                Phone.PhoneID = Row("PhoneID")
                Phone.PhoneType = Row("PhoneType")
                Phone.Extension = Row("Extension")

                If Row("IsText") Then 'Now using the checkbox value from Nucleus (located in the Communication Manager, Edit Contact Entry accessible through the maintain vehicle/customer manager pages)
                    Phone.IsPrimarySMS = True
                Else
                    If Phone.PhoneType = Settings("BOT.MessageManager.sMobileTitle1") OrElse Phone.PhoneType = Settings("BOT.MessageManager.sMobileTitle2") Then
                        Phone.IsSecondarySMS = True
                    End If
                End If
                ReturnList.Add(Phone)
            End If
        Next
        Return ReturnList
    End Function

    Public Overrides Function GetCustomers(SearchText As String) As List(Of CustomerItem)
        Dim ReturnList As New List(Of CustomerItem)
        Dim SQL As String = String.Empty
        SQL = SQL & "          DECLARE @SearchText nvarchar(255)"
        SQL = SQL & "          SET @SearchText = '{0}%'"
        SQL = SQL & " 	    SELECT c.CUCD AS CustomerID, c.SITENO AS CustomerLocationID, COALESCE(c.NAME, '') AS CustomerName, COALESCE(c.ADDRESS1, '') AS Address, COALESCE(c.CITY, '') AS City, "
        SQL = SQL & " 	 		COALESCE(c.STATE, '') AS State, COALESCE(c.ZIP, '') AS Zip,"
        SQL = SQL & " 	 		COALESCE((SELECT TOP 1 CNumber FROM  CustContact WHERE EFLAG = 1 AND CUCD = c.CUCD AND SITENO = c.SITENO), '') AS Email"
        SQL = SQL & " 	 	FROM CUSTOMER AS c"
        SQL = SQL & " 	 	WHERE c.NAME LIKE @SearchText AND Active = 1 "
        SQL = String.Format(SQL, Utilities.Parameter(SearchText))
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Results.Rows
            Dim Customer As New CustomerItem
            Customer.CustomerID = Row("CustomerID")
            Customer.LocationID = Row("CustomerLocationID")
            Customer.FullName = Row("CustomerName")
            Customer.Address = Row("Address")
            Customer.City = Row("City")
            Customer.State = Row("State")
            Customer.Zip = Row("Zip")
            Customer.Email = Row("Email")
            ReturnList.Add(Customer)
        Next
        Return ReturnList
    End Function

    Public Overrides Function GetEmployees() As List(Of EmployeeItem)
        Dim ReturnList As New List(Of EmployeeItem)
        Dim SQL As String = String.Empty
        SQL = SQL & "SELECT * FROM EMPLOYEE WHERE ACTIVE = 1 ORDER BY NAME"
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Results.Rows
            Dim NewItem As New EmployeeItem
            NewItem.Name = Row("Name")
            NewItem.EmployeeID = Row("ECUCD")
            NewItem.LocationID = Row("SITENO")
            ReturnList.Add(NewItem)
        Next
        Return ReturnList
    End Function
    Public Overrides Function GetLubeStickerSelection(Vehicle As VehicleItem) As LubeStickerItem
        Dim LubeSticker As LubeStickerItem = Nothing
        If Not Vehicle Is Nothing Then
            If IsNumeric(Vehicle.VehicleID) Then
                Dim SQL As String
                SQL = " SELECT TOP 1 * FROM  BOT_LSP_Selection WHERE VehicleID = '{0}' AND VehicleLocationID = '{1}' AND LocationID = {2} ORDER BY DatePerformed DESC "
                SQL = String.Format(SQL, Utilities.Parameter(Vehicle.VehicleID), Utilities.Parameter(Vehicle.LocationID), GetLocationID())
                Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
                If Results.Rows.Count = 1 Then
                    LubeSticker = New LubeStickerItem
                    LubeSticker.Interval.AddDays = Results.Rows(0)("AddDays")
                    LubeSticker.Interval.AddOdometer = Results.Rows(0)("AddOdom")
                    LubeSticker.Viscosity = Utilities.CheckDbNull(Results.Rows(0)("OilViscosity"), String.Empty)
                    LubeSticker.Interval.Description = Utilities.CheckDbNull(Results.Rows(0)("OilType"), "Custom Interval")
                End If
            End If
        End If
        Return LubeSticker
    End Function
    Public Overrides Function GetPhoneDescriptions() As List(Of String)
        Dim ReturnList As New List(Of String)
        Dim SQL As String = "SELECT CNAME FROM CustConType WHERE Active = 1  "
        SQL = String.Format(SQL, GetLocationID())
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Results.Rows
            ReturnList.Add(Row("CNAME"))
        Next
        Return ReturnList
    End Function
    Public Overrides Function GetRecommendations(Vehicle As VehicleItem) As List(Of RecommendationItem)
        Return New List(Of RecommendationItem)
    End Function
    Public Overrides Function GetRecommendations(StartDate As Date, EndDate As Date) As List(Of RecommendationItem)
        Return New List(Of RecommendationItem)
    End Function
    Protected Overrides Function GetSettings(SettingsDictionary As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Dim Results As DataRowCollection = _DatabaseConnection.FillDataTable(String.Format("SELECT [key], [VALUE] FROM  SharedSettings WHERE [Key] LIKE 'BOT.%' AND LocationID = {0} ", GetLocationID)).Rows
        For Each Row As DataRow In Results
            If SettingsDictionary.ContainsKey(Row("Key")) Then
                SettingsDictionary(Row("Key")) = Row("Value")
            End If
        Next
        Return SettingsDictionary
    End Function
    Public Overrides Function GetShop() As ShopItem
        Dim ReturnItem As New ShopItem
        Dim SQL As String = " SELECT SiteNo, Name, Address1, City, State, Zip, Phone FROM SITES WHERE SiteNo = {0}"
        SQL = String.Format(SQL, GetLocationID)
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If Results.Rows.Count = 1 Then
            Dim Row As DataRow = Results.Rows(0)
            ReturnItem.LocationID = Row("SiteNo")
            ReturnItem.Name = Row("Name")
            ReturnItem.Address = Row("Address1")
            ReturnItem.City = Row("City")
            ReturnItem.State = Row("State")
            ReturnItem.Zip = Row("Zip")
            ReturnItem.Phone = Row("Phone")
        End If
        Return ReturnItem
    End Function
    Public Overrides Function GetShops() As List(Of ShopItem)
        Dim ReturnList As New List(Of ShopItem)
        Dim SQL As String = " SELECT SiteNo, Name, Address1, City, State, Zip, Phone FROM SITES ORDER BY Name"
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Results.Rows
            Dim NewShop As New ShopItem
            NewShop.LocationID = Row("SiteNo")
            NewShop.Name = Row("Name")
            NewShop.Address = Row("Address1")
            NewShop.City = Row("City")
            NewShop.State = Row("State")
            NewShop.Zip = Row("Zip")
            NewShop.Phone = Row("Phone")
            ReturnList.Add(NewShop)
        Next
        Return ReturnList
    End Function
    Public Overrides Function GetTeamChat(CurrentUser As EmployeeItem, ChattingWithEmployee As EmployeeItem) As String
        Dim SQL As String = String.Empty
        If ChattingWithEmployee Is Nothing Then
            SQL = SQL & "                                  SELECT      ISNULL(EMPLOYEE.NAME, '') AS SentFromUserName,"
            SQL = SQL & "                                      ISNULL(BOT_Mobile_TeamChat.SentFromUserID, -1) AS SentFromUserID,"
            SQL = SQL & "                                      ISNULL(BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
            SQL = SQL & "                                      ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
            SQL = SQL & "                                      CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
            SQL = SQL & "                                      BOT_Mobile_TeamChat.DateTimeStamp"
            SQL = SQL & "                                  FROM            BOT_Mobile_TeamChat LEFT OUTER JOIN"
            SQL = SQL & "                                                              Employee ON BOT_Mobile_TeamChat.SentFromUserID = Employee.ECUCD AND  BOT_Mobile_TeamChat.SentFromUserLocationID = Employee.SITENO "
            SQL = SQL & "                                  WHERE BOT_Mobile_TeamChat.IsDeleted <> 1 AND  DateTimeStamp >= DATEADD(WEEK, -1, GETDATE())"
            SQL = SQL & "                                              AND SentToUserID IS NULL AND LocationID = {0} "
            SQL = SQL & "                                  ORDER BY DateTimeStamp"
            SQL = String.Format(SQL, GetLocationID)
        Else
            SQL = SQL & " 			                    DECLARE @CurrentUserID int "
            SQL = SQL & "                                DECLARE @ChattingWithUserID int "
            SQL = SQL & " 			                    DECLARE @CurrentUserLocationID int "
            SQL = SQL & "                                DECLARE @ChattingWithUserLocationID int "
            SQL = SQL & "                                DECLARE @LocationID int "
            SQL = SQL & "                                SET @CurrentUserID = '{0}'"
            SQL = SQL & "                                SET @ChattingWithUserID = '{1}'"
            SQL = SQL & "                                SET @CurrentUserLocationID = '{2}'"
            SQL = SQL & "                                SET @ChattingWithUserLocationID = '{3}'"
            SQL = SQL & "                                SET @LocationID = {4}"
            SQL = SQL & "                                            SELECT    ISNULL(EMPLOYEE.NAME, '')  AS SentFromUserName,"
            SQL = SQL & "                                                ISNULL(BOT_Mobile_TeamChat.SentFromUserID, -1) AS SentFromUserID,"
            SQL = SQL & "                                                ISNULL(BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
            SQL = SQL & "                                                ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
            SQL = SQL & "                                                CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
            SQL = SQL & "                                                BOT_Mobile_TeamChat.DateTimeStamp"
            SQL = SQL & "                                            FROM            BOT_Mobile_TeamChat LEFT OUTER JOIN"
            SQL = SQL & "                                                                        Employee ON BOT_Mobile_TeamChat.SentFromUserID = Employee.ECUCD AND  BOT_Mobile_TeamChat.SentFromUserLocationID = Employee.SITENO "
            SQL = SQL & "                                            WHERE BOT_Mobile_TeamChat.IsDeleted <> 1 AND  DateTimeStamp >= DATEADD(WEEK, -1, GETDATE()) "
            SQL = SQL & "                                                        AND ("
            SQL = SQL & "                                                                (SentFromUserID = @ChattingWithUserID AND SentToUserID = @CurrentUserID AND SentFromUserLocationID = @ChattingWithUserLocationID AND SentToUserLocationID = @CurrentUserLocationID)"
            SQL = SQL & "                                                                    OR"
            SQL = SQL & "                                                                 (SentFromUserID = @CurrentUserID AND SentToUserID = @ChattingWithUserID AND SentFromUserLocationID = @CurrentUserLocationID AND SentToUserLocationID = @ChattingWithUserLocationID)"
            SQL = SQL & "                                                        ) AND LocationID = @LocationID "
            SQL = SQL & "                                            ORDER BY DateTimeStamp"
            SQL = String.Format(SQL, Utilities.Parameter(CurrentUser.EmployeeID), Utilities.Parameter(ChattingWithEmployee.EmployeeID), Utilities.Parameter(CurrentUser.LocationID), Utilities.Parameter(ChattingWithEmployee.LocationID), GetLocationID)
        End If


        Dim ReturnValue As New Text.StringBuilder
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Results.Rows
            Dim MessageItem As New TeamChatItem(Row)
            ReturnValue.Append(MessageItem.CreateChatMessage())
        Next
        Return ReturnValue.ToString()
    End Function
    Public Overrides Function GetTeamChatMostRecent() As TeamChatItem
        Dim ReturnValue As New TeamChatItem
        Dim SQL As String = String.Empty
        SQL = SQL & " SELECT    TOP 1 TeamChatID, SentFromUserID, SentFromUserLocationID, SentToUserID, SentToUserLocationID, MessageText, BOT_Mobile_TeamChat.DateTimeStamp, ISNULL(Employee.Name, '') AS SentFromUserName"
        SQL = SQL & "             FROM             BOT_Mobile_TeamChat LEFT OUTER JOIN"
        SQL = SQL & "                                       Employee ON  BOT_Mobile_TeamChat.SentFromUserID =  Employee.ECUCD AND BOT_Mobile_TeamChat.SentFromUserLocationID = Employee.SITENO"
        SQL = SQL & "             WHERE BOT_Mobile_TeamChat.IsDeleted = 0  AND LocationID = {0}  "
        SQL = SQL & "             ORDER BY DateTimeStamp DESC"
        SQL = String.Format(SQL, GetLocationID)
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If Results.Rows.Count > 0 Then
            ReturnValue.TeamChatID = Results.Rows(0)("TeamChatID")

            If Utilities.CheckDbNull(Results.Rows(0)("SentFromUserID"), String.Empty).ToString <> String.Empty Then 'Sent from user
                ReturnValue.SentFromUser = New EmployeeItem(Results.Rows(0)("SentFromUserID").ToString)
                ReturnValue.SentFromUser.LocationID = Utilities.CheckDbNull(Results.Rows(0)("SentFromUserLocationID"), String.Empty)
                ReturnValue.SentFromUser.Name = Utilities.CheckDbNull(Results.Rows(0)("SentFromUserName"), String.Empty)
            End If
            If Utilities.CheckDbNull(Results.Rows(0)("SentToUserID"), String.Empty).ToString <> String.Empty Then 'Sent to specific user
                ReturnValue.SentToUser = New EmployeeItem(Results.Rows(0)("SentToUserID").ToString)
                ReturnValue.SentToUser.LocationID = Utilities.CheckDbNull(Results.Rows(0)("SentToUserLocationID"), String.Empty)
            End If
            ReturnValue.MessageText = Utilities.CheckDbNull(Results.Rows(0)("MessageText"), String.Empty)
            ReturnValue.DateTimeStamp = Utilities.CheckDbNull(Results.Rows(0)("DateTimeStamp"), Date.Now)
        End If
        Return ReturnValue
    End Function
    Public Overrides Function GetTextMessages(NumberOfMessages As Integer) As System.Collections.Generic.List(Of TextMessageItem)
        Dim SQL As String = "SELECT DISTINCT TOP {0}  *  from BOT_Text_Transaction WHERE LocationID = {1} ORDER BY TimeSent DESC"
        SQL = String.Format(SQL, NumberOfMessages.ToString(), GetLocationID())
        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function
    Public Overrides Function GetTextMessagesByCustomer(Customer As CustomerItem) As List(Of TextMessageItem)
        Dim SQL As String = "SELECT DISTINCT  *  from  BOT_Text_Transaction Where CustID = '{0}'  AND LocationID = {1} ORDER BY TimeSent ASC"
        SQL = String.Format(SQL, Utilities.Parameter(Customer.CustomerID), GetLocationID())
        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function
    Public Overrides Function GetTextMessagesByCustomerPhone(Phone As PhoneNumberItem) As List(Of TextMessageItem)
        Dim SQL As String = "SELECT DISTINCT  *  FROM  BOT_Text_Transaction Where PhoneNum = '{0}' AND LocationID = {1} ORDER BY TimeSent ASC"
        SQL = String.Format(SQL, Utilities.Parameter(Phone.PhoneNumber), GetLocationID())
        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

End Class
