Imports System.Data.Odbc
Imports System.Text

Partial Public Class ShopManagementCymeRio
    Inherits ShopManagement

    ''' <summary>
    ''' Returns a shop only when the SHOP table yields exactly one row; with zero or several rows
    ''' the result stays Nothing. The isNull wrappers turn NULL address fields into empty strings,
    ''' so the CType casts to String below receive text rather than DBNull.
    ''' </summary>
    Public Overrides Function GetShop() As ShopItem

        Dim mResult As ShopItem = Nothing

        Dim mSQL As String = String.Empty
        mSQL &= " SELECT  Shop.NameShop AS ShopName, "
        mSQL &= " 		isNull(Shop.Address1,'') AS [Address], "
        mSQL &= " 		isNull(Shop.City,'') AS City, "
        mSQL &= " 		isNull(Shop.State,'') AS [State], "
        mSQL &= " 		isNull(Shop.Zip,'') AS ZipCode, "
        mSQL &= " 	    isNull(Shop.Phone,'') AS Phone "
        mSQL &= " FROM dbo.SHOP Shop "

        Dim mResultsTable As DataTable = _DatabaseConnection.FillDataTable(mSQL)


        If mResultsTable.Rows.Count = 1 Then
            Dim mRow As DataRow = mResultsTable.Rows(0)
            mResult = New ShopItem
            mResult.Name = CType(mRow("ShopName"), String)
            mResult.Address = CType(mRow("Address"), String)
            mResult.City = CType(mRow("City"), String)
            mResult.State = CType(mRow("State"), String)
            mResult.Zip = CType(mRow("ZipCode"), String)
            mResult.Phone = CType(mRow("Phone"), String)
            ' The phone value read from the row is replaced by the output of
            ' Utilities.RemoveNonNumeric, so callers get the processed form rather than the stored
            ' text.
            mResult.Phone = Utilities.RemoveNonNumeric(mResult.Phone)
        End If
        Return mResult


    End Function

    ''' <summary>
    ''' Wraps GetShop in a one-element list. This matches IsMultiLocation returning False. If
    ''' GetShop returns Nothing, the list still holds one entry, and that entry is Nothing.
    ''' </summary>
    Public Overrides Function GetShops() As System.Collections.Generic.List(Of ShopItem)

        Dim mResult As New List(Of ShopItem)
        mResult.Add(GetShop)
        Return mResult

    End Function

    ''' <summary>
    ''' Builds one string by appending each row's TeamChatItem.CreateChatMessage output in ascending
    ''' DateTimeStamp order. Only messages not flagged IsDeleted and stamped within the last week,
    ''' measured against the server clock, are read.
    ''' </summary>
    Public Overrides Function GetTeamChat(CurrentUser As EmployeeItem, ChattingWithEmployee As EmployeeItem) As String

        Dim mResult As New StringBuilder

        Dim mSQL As String = String.Empty

        ' The LEFT OUTER JOIN keeps messages whose sender has no Employee row. Their sender name
        ' comes back as '' and a missing sender ID as -1.
        mSQL &= " SELECT      ISNULL(dbo.Employee.[Name], '') AS SentFromUserName,"
        mSQL &= "              ISNULL(BOT_Mobile_TeamChat.SentFromUserID, -1) AS SentFromUserID,"
        mSQL &= "              ISNULL(dbo.BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
        mSQL &= "              ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
        ' Style 100 of CONVERT gives the month-name text form of the stamp. The raw DateTimeStamp
        ' is also selected so the ORDER BY and the row both have it.
        mSQL &= "              CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
        mSQL &= "              dbo.BOT_Mobile_TeamChat.DateTimeStamp"
        mSQL &= "  FROM            dbo.BOT_Mobile_TeamChat LEFT OUTER JOIN"
        mSQL &= "                           dbo.Employee ON dbo.BOT_Mobile_TeamChat.SentFromUserID = dbo.Employee.EmployeeId"
        mSQL &= "  WHERE BOT_Mobile_TeamChat.IsDeleted = 0 AND DateTimeStamp >= DATEADD(WEEK, -1, GETDATE())  "
        ' The pair filter applies only when both employees are given, and it matches messages in
        ' either direction. When either one is Nothing, every recent message is returned. Any
        ' apostrophe in the IDs is doubled before it goes into the quoted literals.
        If CurrentUser IsNot Nothing AndAlso ChattingWithEmployee IsNot Nothing Then
            mSQL &= String.Format(" AND ((BOT_Mobile_TeamChat.SentFromUserID = '{0}' AND BOT_Mobile_TeamChat.SentToUserID = '{1}') OR (BOT_Mobile_TeamChat.SentFromUserID = '{1}' AND BOT_Mobile_TeamChat.SentToUserID = '{0}')) ",
                                  Replace(CurrentUser.EmployeeID.ToString, "'", "''"), Replace(ChattingWithEmployee.EmployeeID.ToString, "'", "''"))
        End If
        mSQL &= " ORDER BY DateTimeStamp"

        Dim mResultsTable As DataTable = _DatabaseConnection.FillDataTable(mSQL)

        For Each mRow As DataRow In mResultsTable.Rows
            Dim mTeamChatItem As New TeamChatItem(mRow)
            mResult.Append(mTeamChatItem.CreateChatMessage)
        Next

        Return mResult.ToString

    End Function


    ''' <summary>
    ''' Shared row mapper for the three GetTextMessages queries. The direction, phonenum,
    ''' textmessage and TimeSent columns are read as they come. CustID, msgGuid, CustName and
    ''' MediaUrl fall back to "" when DBNull, so a message with no customer still gets a
    ''' CustomerItem built from "". Lookups by name such as "direction" match regardless of case
    ''' when there is no exact-case column.
    ''' </summary>
    Private Function ParseTextMessageDataTable(Results As DataTable) As List(Of TextMessageItem)
        Dim mResult As New List(Of TextMessageItem)

        For Each mRow As DataRow In Results.Rows
            Dim mTextMessageItem As New TextMessageItem
            mTextMessageItem.Direction = TextMessageItem.DirectionFromString(mRow("direction"))
            mTextMessageItem.Phone = mRow("phonenum")
            mTextMessageItem.Message = mRow("textmessage")
            mTextMessageItem.TimeSent = mRow("TimeSent")
            mTextMessageItem.Customer = New CustomerItem(If(IsDBNull(mRow("CustID")), "", mRow("CustID").ToString))
            mTextMessageItem.MessageGuid = If(IsDBNull(mRow("msgGuid")), "", mRow("msgGuid").ToString)
            mTextMessageItem.ContactName = If(IsDBNull(mRow("CustName")), "", mRow("CustName").ToString)
            mTextMessageItem.MediaUrl = If(IsDBNull(mRow("MediaUrl")), "", mRow("MediaUrl").ToString)
            mResult.Add(mTextMessageItem)
        Next

        Return mResult
    End Function


    ''' <summary>
    ''' Returns the newest messages first. For example, 20 becomes "SELECT DISTINCT TOP 20 ...".
    ''' DISTINCT runs over every column, so only fully identical rows collapse.
    ''' </summary>
    Public Overrides Function GetTextMessages(NumberOfMessages As Integer) As List(Of TextMessageItem)

        Dim mSQL As String = "SELECT DISTINCT TOP {0}  *  from dbo.BOT_Text_Transaction ORDER BY TimeSent DESC"

        mSQL = String.Format(mSQL, NumberOfMessages.ToString)

        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(mSQL))

    End Function

    ''' <summary>
    ''' Unlike GetTextMessages, this has no row limit and sorts oldest first, which gives a
    ''' conversation in reading order. The customer ID has its apostrophes doubled before it is
    ''' placed in the quoted literal.
    ''' </summary>
    Public Overrides Function GetTextMessagesByCustomer(Customer As CustomerItem) As List(Of TextMessageItem)

        Dim mSQL = "SELECT DISTINCT  *  from dbo.BOT_Text_Transaction Where CustID = '{0}' ORDER BY TimeSent ASC"

        mSQL = String.Format(mSQL, Replace(Customer.CustomerID, "'", "''"))

        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(mSQL))

    End Function

    ''' <summary>
    ''' Same query and ordering as GetTextMessagesByCustomer, but matched on the stored PhoneNum
    ''' text. The number must therefore match the stored format exactly.
    ''' </summary>
    Public Overrides Function GetTextMessagesByCustomerPhone(PhoneNumber As PhoneNumberItem) As List(Of TextMessageItem)

        Dim mSQL = "SELECT DISTINCT  *  from dbo.BOT_Text_Transaction Where PhoneNum = '{0}' ORDER BY TimeSent ASC"

        mSQL = String.Format(mSQL, Replace(PhoneNumber.PhoneNumber, "'", "''"))

        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(mSQL))

    End Function


    ''' <summary>
    ''' TemplateID is taken ByRef but never reassigned here. Any value IsNumeric rejects returns
    ''' Nothing before a query runs, so only numeric text is appended to the SQL. When several rows
    ''' match, the first one is used.
    ''' </summary>
    Public Overrides Function GetTextMessageTempate(ByRef TemplateID As String) As TitleDescriptionItem

        If Not IsNumeric(TemplateID) Then Return Nothing

        Dim msql As String = "select * from dbo.BOT_Text_Template where templateid = " & TemplateID

        Dim mResults = _DatabaseConnection.FillDataTable(msql)

        If mResults.Rows.Count > 0 Then

            Return New TitleDescriptionItem(mResults.Rows(0)("TemplateID"), mResults.Rows(0)("TemplateName"), mResults.Rows(0)("TemplateMessage"))
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Loads every template with no filter or ordering, so the list follows the order the database
    ''' returns. The ID is passed as text here, while the title and message are passed as the raw
    ''' row values.
    ''' </summary>
    Public Overrides Function GetTextMessageTemplates() As System.Collections.Generic.List(Of TitleDescriptionItem)
        Dim mResult As New List(Of TitleDescriptionItem)

        Dim mSQL As String = "SELECT * FROM dbo.BOT_Text_Template  "

        Dim mResults = _DatabaseConnection.FillDataTable(mSQL)

        For Each mRow As DataRow In mResults.Rows
            Dim mTextTemplateItem As New TitleDescriptionItem(mRow("TemplateID").ToString, mRow("TemplateName"), mRow("TemplateMessage"))
            mResult.Add(mTextTemplateItem)
        Next


        Return mResult

    End Function

    ''' <summary>
    ''' Returns Nothing unless VehicleID passes IsNumeric and the query yields exactly one row. The
    ''' LEFT OUTER JOIN to BOT_Mobile_VehicleImage means a vehicle with two image rows returns two
    ''' rows and so yields Nothing. A vehicle with no image gets ImageUnique "".
    ''' </summary>
    Public Overrides Function GetVehicle(Vehicle As VehicleItem) As VehicleItem

        Dim mResult As VehicleItem = Nothing

        If IsNumeric(Vehicle.VehicleID) Then
            Dim mSQL As String = String.Empty
            mSQL &= "              SELECT V.VehicleID"
            mSQL &= "              		,ISNULL(V.Year, '') AS VehicleYear"
            mSQL &= "              		,ISNULL(V.Make, '') AS VehicleMake"
            mSQL &= "              		,ISNULL(V.Model, '') AS VehicleModel"
            mSQL &= "              		,ISNULL(V.License,'') AS License"
            mSQL &= "              		,ISNULL(V.VIN,'') AS Vin"
            mSQL &= "              		,ISNULL(V.UnitNumber,'') AS UnitNo"
            mSQL &= " 					,ISNULL(CAST(BOT_Mobile_VehicleImage.ImageUnique AS nvarchar(50)),'') AS VehicleImage"
            mSQL &= "              	FROM dbo.Vehicle V  LEFT OUTER JOIN"
            mSQL &= " 						BOT_Mobile_VehicleImage ON V.VehicleID = BOT_Mobile_VehicleImage.VehicleID "
            mSQL &= "              	WHERE V.VehicleID = " & Vehicle.VehicleID

            Dim mResultsTable As DataTable = _DatabaseConnection.FillDataTable(mSQL)

            If mResultsTable.Rows.Count = 1 Then
                Dim mRow As DataRow = mResultsTable.Rows(0)
                mResult = New VehicleItem
                ' The ID is copied from the argument rather than from the row. Both are equal
                ' because the WHERE clause matches on it.
                mResult.VehicleID = Vehicle.VehicleID
                mResult.Year = mRow("VehicleYear")
                mResult.Make = mRow("VehicleMake")
                mResult.Model = mRow("VehicleModel")
                mResult.License = mRow("License")
                mResult.VIN = mRow("Vin")
                mResult.UnitNumber = mRow("UnitNo")
                mResult.ImageUnique = mRow("VehicleImage")
            End If


        End If

        Return mResult

    End Function

    ''' <summary>
    ''' Lists open orders that have an RONumber, sorted by customer last name. The INNER JOINs leave
    ''' out any order whose customer or vehicle row is missing.
    ''' </summary>
    Public Overrides Function GetWorkInProgress() As System.Collections.Generic.List(Of WorkOrderItem)

        Dim mResult As New List(Of WorkOrderItem)

        Dim mSQL As String

        mSQL = "


         SELECT 
                ERC.ERCID AS OrderID, 
        	  ERC.EstimateNumber, 
                ERC.RONumber, 
              c.CustomerID, Vehicle.VehicleID, 
         	  ISNULL(c.BusName, '') AS Company, 
         	  ISNULL(c.NameFirst, '') AS FirstName, 
         	  ISNULL(c.NameLast, '') AS LastName, 
         	  ISNULL(Vehicle.Year, '') AS VehicleYear, 
         	  ISNULL(Vehicle.Make, '') AS VehicleMake, 
         	  ISNULL(Vehicle.Model, '') AS VehicleModel, 
         	  ISNULL(MileageIn, 0) AS OdometerIn, 
         	  ISNULL(MileageOut, 0) AS OdometerOut, 
         	  ERC.ERCType AS OrderType,
              COALESCE(ERC.CreateDate, ERC.[timestamp], ERC.timepromised, getdate())  AS OrderDate
          FROM Customer c 
          INNER JOIN ERC ON c.CustomerID = ERC.CustomerID 
          INNER JOIN Vehicle ON ERC.VehicleID = Vehicle.VehicleID 
          WHERE RONumber IS NOT NULL AND ERCStatus = 'Open' 
          ORDER BY ISNULL(c.NameLast, '') 


"


        Dim mResults = _DatabaseConnection.FillDataTable(mSQL)

        For Each mRow As DataRow In mResults.Rows

            Dim mWorkInProgressItem As New WorkOrderItem
            mWorkInProgressItem.WorkOrderID = mRow("OrderID")
            mWorkInProgressItem.OdometerIn = mRow("OdometerIn")
            mWorkInProgressItem.OdometerOut = mRow("OdometerOut")
            mWorkInProgressItem.OrderDate = mRow("OrderDate")

            ' Type codes map as follows: "85" to Estimate, "86" to RepairOrder, and "87" or any
            ' other value to Invoice. Every row therefore gets a type.
            Select Case mRow("OrderType")
                Case "85"
                    mWorkInProgressItem.WorkOrderType = WorkOrderItem.OrderType.Estimate
                Case "86"
                    mWorkInProgressItem.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                Case "87"
                    mWorkInProgressItem.WorkOrderType = WorkOrderItem.OrderType.Invoice
                Case Else ' we should never get to this, but to be safe
                    mWorkInProgressItem.WorkOrderType = WorkOrderItem.OrderType.Invoice
            End Select

            ' Only estimates show EstimateNumber. Repair orders and invoices show RONumber. For
            ' example, a row with OrderType "86" and RONumber 1234 gets WorkOrderNumber 1234.
            If mWorkInProgressItem.WorkOrderType = WorkOrderItem.OrderType.Estimate Then
                mWorkInProgressItem.WorkOrderNumber = mRow("EstimateNumber")
            Else
                mWorkInProgressItem.WorkOrderNumber = mRow("RONumber")
            End If

            ' The row values are late bound, so each is converted for both the whitespace test and
            ' the numeric comparison. A customer or vehicle is attached only when its ID is above
            ' zero; otherwise the property keeps its default.
            If Not String.IsNullOrWhiteSpace(mRow("CustomerID")) AndAlso mRow("CustomerID") > 0 Then
                Dim mCustomer As New CustomerItem
                mCustomer.CustomerID = mRow("CustomerID")
                mCustomer.Company = mRow("Company")
                mCustomer.FirstName = mRow("FirstName")
                mCustomer.LastName = mRow("LastName")
                mWorkInProgressItem.Customer = mCustomer
            End If

            If Not String.IsNullOrWhiteSpace(mRow("VehicleID")) AndAlso mRow("VehicleID") > 0 Then
                Dim mVehicle As New VehicleItem
                mVehicle.VehicleID = mRow("VehicleID")
                mVehicle.Year = mRow("VehicleYear")
                mVehicle.Make = mRow("VehicleMake")
                mVehicle.Model = mRow("VehicleModel")
                mWorkInProgressItem.Vehicle = mVehicle
            End If

            mResult.Add(mWorkInProgressItem)

        Next

        Return mResult


    End Function

    ''' <summary>
    ''' Loads a single order by ERCID and returns Nothing for a non-numeric ID or when the row count
    ''' is not exactly one. The LEFT OUTER JOINs keep orders that lack a customer or vehicle; those
    ''' IDs come back as DBNull and are tested with IsDBNull below.
    ''' </summary>
    Public Overrides Function GetWorkOrder(WorkOrder As WorkOrderItem) As WorkOrderItem

        Dim mResult As WorkOrderItem = Nothing

        If Not IsNumeric(WorkOrder.WorkOrderID) Then Return mResult

        Dim mSQL As String = String.Empty
        mSQL &= " select Head.ERCID AS OrderID, "
        mSQL &= " 		Head.EstimateNumber AS OrderNumber,"
        mSQL &= " 		Head.RONumber, Head.EstimateNumber, "
        mSQL &= " 		Head.CustomerID, "
        mSQL &= " 		ISNULL(c.BusName,'') AS Company,"
        mSQL &= " 		ISNULL(c.NameFirst,'') AS FirstName,"
        mSQL &= " 		ISNULL(c.NameLast,'') AS LastName,"
        mSQL &= " 		Head.VehicleID, "
        ' Year is converted to nvarchar before ISNULL, so a missing year becomes '' instead of
        ' failing the type check in ISNULL.
        mSQL &= " 		ISNULL(CONVERT(nvarchar,v.[Year]),'') AS VehicleYear,"
        mSQL &= " 		ISNULL(v.Make,'') AS VehicleMake,"
        mSQL &= " 		ISNULL(v.Model,'') AS VehicleModel,"
        mSQL &= " 	  ISNULL(MileageIn, 0) AS OdometerIn, "
        mSQL &= " 	  ISNULL(MileageOut, 0) AS OdometerOut, "
        mSQL &= " 		Head.ERCType as OrderType "
        mSQL &= " FROM dbo.ERC Head"
        mSQL &= " LEFT OUTER JOIN dbo.Customer c ON c.CustomerID = Head.CustomerID"
        mSQL &= " LEFT OUTER JOIN dbo.Vehicle v ON v.VehicleID = head.VehicleID"
        mSQL &= " WHERE Head.ERCID = {0}"

        Dim mResults = _DatabaseConnection.FillDataTable(String.Format(mSQL, WorkOrder.WorkOrderID))

        If mResults.Rows.Count = 1 Then
            Dim mRow As DataRow = mResults.Rows(0)
            mResult = New WorkOrderItem
            mResult.WorkOrderID = mRow("OrderID")
            ' This is a fallback number. Codes 85 to 88 overwrite it below. Any other code leaves
            ' WorkOrderNumber equal to the ID and WorkOrderType at its default.
            mResult.WorkOrderNumber = mRow("OrderID")
            mResult.OdometerIn = mRow("OdometerIn")
            mResult.OdometerOut = mRow("OdometerOut")
            Select Case mRow("OrderType")
                Case "85"
                    mResult.WorkOrderType = WorkOrderItem.OrderType.Estimate
                    mResult.WorkOrderNumber = mRow("EstimateNumber")
                Case "86"
                    mResult.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                    mResult.WorkOrderNumber = mRow("RONumber")
                Case "87", "88"
                    mResult.WorkOrderType = WorkOrderItem.OrderType.Invoice  '88 = Credit Note
                    mResult.WorkOrderNumber = mRow("RONumber")
            End Select

            If Not IsDBNull(mRow("CustomerID")) AndAlso mRow("CustomerID") > 0 Then
                Dim mCustomer As New CustomerItem
                mCustomer.CustomerID = mRow("CustomerID")
                mCustomer.Company = mRow("Company")
                mCustomer.FirstName = mRow("FirstName")
                mCustomer.LastName = mRow("LastName")
                mResult.Customer = mCustomer
            End If

            If Not IsDBNull(mRow("VehicleID")) AndAlso mRow("VehicleID") > 0 Then
                Dim mVehicle As New VehicleItem
                mVehicle.VehicleID = mRow("VehicleID")
                mVehicle.Year = mRow("VehicleYear")
                mVehicle.Make = mRow("VehicleMake")
                mVehicle.Model = mRow("VehicleModel")
                mResult.Vehicle = mVehicle
            End If
        End If

        Return mResult

    End Function

    ''' <summary>
    ''' Reads the order shown in the desktop window. It finds the top window by class name, then its
    ''' MDIClient child, then the first child form, and reads that form's caption. It then loads the
    ''' order through GetWorkOrder. Returns Nothing when no caption matches or no number follows ":
    ''' ".
    ''' </summary>
    Public Overrides Function GetWorkOrderFromScreen() As WorkOrderItem

        Dim mOrderID As String = String.Empty
        Dim mTempOrderID As String = String.Empty


        Dim mWinHandle As IntPtr
        Dim mMDIClientHandle As IntPtr
        Dim mFormDCHandle As IntPtr

        mWinHandle = Win32Helper.FindWindow("ThunderRT6MDIForm", Nothing)
        mMDIClientHandle = Win32Helper.FindWindowEx(mWinHandle, 0, "MDIClient", Nothing)
        mFormDCHandle = Win32Helper.FindWindowEx(mMDIClientHandle, 0, "ThunderRT6FormDC", Nothing)
        Dim mActiveTab As String = Win32Helper.GetTextFromHandle(mFormDCHandle)

        If mActiveTab.Contains("Repair Order") Or mActiveTab.Contains("Estimate") Or mActiveTab.Contains("Invoice") Then
            ' The number is everything after the first ": ". For "Repair Order: 1052", IndexOf
            ' returns 12, the start moves to 14, and Substring yields "1052".
            Dim mIndex As Integer = mActiveTab.IndexOf(": ")
            If mIndex <> -1 Then
                mIndex = mIndex + 2
                mOrderID = mActiveTab.Substring(mIndex)

                If IsNumeric(mOrderID) Then

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    '''' Convert order number to order ID
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    '''' Starting with R12 database, grid will contain order id, not order number
                    '''' Instead of replacing Convert function, which would require scripting, 
                    '''' just check if passed value is a valid order number.
                    '''' If the value isn't a valid number, then just pass along the original value
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    If mActiveTab.Contains("Repair Order") Or mActiveTab.Contains("Invoice") Then
                        ' "Repair Order" and "Invoice" are tested before "Estimate" in this
                        ' If/ElseIf, so a caption containing both kinds resolves through RONumber.
                        mTempOrderID = _DatabaseConnection.Scalar($"SELECT ERCID FROM ERC WHERE RONumber = {mOrderID}")
                    ElseIf mActiveTab.Contains("Estimate") Then
                        mTempOrderID = _DatabaseConnection.Scalar($"SELECT ERCID FROM ERC WHERE EstimateNumber = {mOrderID}")
                    End If
                    ' A non-empty lookup result replaces the screen value. An empty or Nothing
                    ' result keeps the screen value, which is then treated as an ERCID by
                    ' GetWorkOrder.
                    If mTempOrderID IsNot Nothing AndAlso
                        mTempOrderID > String.Empty Then
                        mOrderID = mTempOrderID
                    End If
                End If
            End If

        End If


        If mOrderID IsNot Nothing AndAlso
            mOrderID <> String.Empty Then

            ' The string is wrapped in a WorkOrderItem so it can be passed to GetWorkOrder, which
            ' applies its own IsNumeric check.
            Return GetWorkOrder(New WorkOrderItem(mOrderID))

        End If


        Return Nothing

    End Function

    ''' <summary>
    ''' Upsert of one shared setting in a single transaction. The updlock and serializable hints on
    ''' the existence check hold the key range until commit, so two concurrent callers cannot both
    ''' see "missing" and both insert.
    ''' </summary>
    Protected Overrides Sub InsertOrUpdateSetting(Key As String, Value As Object)

        Dim mSQL As String = String.Empty

        mSQL = "begin tran "
        mSQL &= " if exists (select * from dbo.SharedSettings with (updlock,serializable) where [KEY] = ?) "
        mSQL &= " begin "
        mSQL &= "    update dbo.SharedSettings set [value] = ?"
        mSQL &= "    where [key] = ?"
        mSQL &= " end "
        mSQL &= " else "
        mSQL &= " begin "
        mSQL &= "    insert into dbo.SharedSettings ([key], [value]) "
        mSQL &= "    values (?, ?) "
        mSQL &= " end "
        mSQL &= " commit tran "

        ' A Nothing key is stored as an empty string, and the value is stored as its ToString
        ' text.
        Dim mKey As String = If(Key, String.Empty)
        Dim mValue As String = Value.ToString

        Dim mSqlCommand As New OdbcCommand(mSQL)
        ' ODBC binds the ? markers by position and ignores these names. The adds must follow the
        ' marker order in the SQL: the key for the exists check, then the value and key for the
        ' update, then the key and value for the insert.
        mSqlCommand.Parameters.AddWithValue("@Key1", mKey)
        mSqlCommand.Parameters.AddWithValue("@Value1", mValue)
        mSqlCommand.Parameters.AddWithValue("@Key2", mKey)
        mSqlCommand.Parameters.AddWithValue("@Key3", mKey)
        mSqlCommand.Parameters.AddWithValue("@Value2", mValue)

        _DatabaseConnection.Execute(mSqlCommand)

    End Sub

    ''' <summary>
    ''' Server time from GETDATE() stamps the row, which is the same clock GetTeamChat's one-week
    ''' window compares against. A message with no SentToUser stores NULL as the recipient. The
    ''' three parameters are bound positionally in column order.
    ''' </summary>
    Public Overrides Sub InsertTeamChat(TeamChat As TeamChatItem)

        Dim mSQL As String = String.Empty
        mSQL &= " INSERT INTO  BOT_Mobile_TeamChat (SentFromUserID, SentToUserID, MessageText, DateTimeStamp )"
        mSQL &= "      VALUES  (?, ?, ?, GETDATE())"

        Dim mSqlCommand As New OdbcCommand(mSQL)
        mSqlCommand.Parameters.AddWithValue("@SentFromUserID", TeamChat.SentFromUser.EmployeeID)
        mSqlCommand.Parameters.AddWithValue("@SentToUserID", If(TeamChat.SentToUser IsNot Nothing, TeamChat.SentToUser.EmployeeID, DBNull.Value))
        mSqlCommand.Parameters.AddWithValue("@MessageText", TeamChat.MessageText)

        _DatabaseConnection.Execute(mSqlCommand)

    End Sub

    ''' <summary>
    ''' The INSERT and SELECT SCOPE_IDENTITY() run as one batch, so Scalar returns the identity
    ''' created by this insert, converted to the Integer result. Title and description go through
    ''' Utilities.Parameter and are placed inside the quoted literals.
    ''' </summary>
    Public Overrides Function InsertTextMessageTemplate(TextTemplate As TitleDescriptionItem) As Integer

        Dim msql As String = String.Empty
        msql &= " INSERT INTO dbo.BOT_Text_Template(TemplateName, TemplateMessage) "
        msql &= " VALUES('{0}', '{1}') "
        msql &= " SELECT SCOPE_IDENTITY(); "

        msql = String.Format(msql, Utilities.Parameter(TextTemplate.Title), Utilities.Parameter(TextTemplate.Description))

        Return _DatabaseConnection.Scalar(msql)

    End Function


    Public Overrides Function InsertTextMessageTransaction(TextMessage As TextMessageItem) As Boolean

        ' A missing customer or empty ID is replaced on the caller's own TextMessage object by
        ' CustomerItem("NULL"). That sentinel is then sent as DBNull for CustID, so the caller
        ' sees the replaced Customer afterwards.
        If TextMessage.Customer Is Nothing OrElse TextMessage.Customer.CustomerID = String.Empty Then
            TextMessage.Customer = New CustomerItem("NULL")
        End If

        Dim mSQL As String = String.Empty
        mSQL &= " INSERT INTO dbo.BOT_Text_Transaction (PhoneNum, TextMessage, TimeSent, Direction, CustID, msgGUID, CustName, MediaUrl)"
        mSQL &= " VALUES (?, ?, ?, ?, ?, ?, ?, ?)"

        Dim mSqlCommand As New OdbcCommand(mSQL)
        mSqlCommand.Parameters.AddWithValue("@PhoneNum", If(TextMessage.Phone, String.Empty))
        mSqlCommand.Parameters.AddWithValue("@TextMessage", If(TextMessage.Message, String.Empty))
        ' TimeSent is sent as text in the sortable "s" pattern, yyyy-MM-ddTHH:mm:ss, which the
        ' database parses independent of regional settings.
        mSqlCommand.Parameters.AddWithValue("@TimeSent", TextMessage.TimeSent.ToString("s"))
        mSqlCommand.Parameters.AddWithValue("@Direction", If(TextMessageItem.DirectionToString(TextMessage.Direction), String.Empty))
        mSqlCommand.Parameters.AddWithValue("@CustID", If(TextMessage.Customer.CustomerID = "NULL", DBNull.Value, CType(TextMessage.Customer.CustomerID, Object)))
        mSqlCommand.Parameters.AddWithValue("@msgGUID", If(TextMessage.MessageGuid, String.Empty))
        mSqlCommand.Parameters.AddWithValue("@CustName", If(TextMessage.ContactName, String.Empty))
        mSqlCommand.Parameters.AddWithValue("@MediaUrl", If(TextMessage.MediaUrl, String.Empty))

        _DatabaseConnection.Execute(mSqlCommand)

        ' True is returned whenever Execute returns; the row count is not checked.
        Return True

    End Function

    Public Overrides Function IsMultiLocation() As Boolean

        Return False

    End Function

    ''' <summary>
    ''' Mixes two kinds of binding. {0}, {1} and {2} are filled by String.Format before the command
    ''' exists, and the single ? for JobName is bound positionally by ODBC. Because of this, any
    ''' brace added to the SQL text must be doubled.
    ''' </summary>
    Public Overrides Sub UpdateAppointment(Appointment As AppointmentItem)

        Dim mSQL As String = "
                 DECLARE @AppointmentID int
                 DECLARE @StartDate datetime
                 DECLARE @EndDate datetime
                 DECLARE @JobName varchar(100)

                 SET @AppointmentID = {0}
                 SET @JobName = ?
                 SET @StartDate = '{1}'
                 SET @EndDate = '{2}'



                DECLARE @AppointmentHour int
                SET @AppointmentHour = DATEPART(HOUR, @StartDate)

                DECLARE @TimeOfDay nvarchar(20) 
                SET @TimeOfDay = CASE   WHEN @AppointmentHour < 12 THEN 'Morning'
         			                WHEN @AppointmentHour >= 18 THEN 'Evening'
         			                ELSE 'Afternoon' END


                UPDATE dbo.Appointment 
		                SET 
			                TimeOfDay = @TimeOfDay,
			                AppointmentDate = DATEADD(dd, 0, DATEDIFF(dd, 0, @StartDate)),
			                JobName = @JobName,
			                StartTime = @StartDate,
			                EndTime = @EndDate
                WHERE AppointmentID = @AppointmentID

            "

        ' CInt makes the appointment ID an integer before it is inserted. Both dates use the "s"
        ' pattern so the quoted literals parse as datetimes.
        mSQL = String.Format(mSQL, CInt(Appointment.AppointmentID),
                              Appointment.AppointmentDate.ToString("s"), Appointment.AppointmentEndDate.ToString("s"))

        Dim mSqlCommand As New OdbcCommand(mSQL)
        ' The note is cut to 100 characters to match the varchar(100) declaration of @JobName. A
        ' Nothing result is sent as an empty string.
        mSqlCommand.Parameters.AddWithValue("@JobName", If(Utilities.Truncate(Appointment.Note, 100), String.Empty))

        _DatabaseConnection.Execute(mSqlCommand)



    End Sub

    ''' <summary>
    ''' A non-numeric template ID makes this return without doing anything and without an error. The
    ''' parameters are added in the same order as the ? markers: name, message, then ID.
    ''' </summary>
    Public Overrides Sub UpdateTextMessageTemplate(TextTemplate As TitleDescriptionItem)

        If Not IsNumeric(TextTemplate.ID) Then Exit Sub

        Dim msql As String = String.Empty
        msql &= " UPDATE [dbo].[BOT_Text_Template]"
        msql &= "    SET [TemplateName] = ? "
        msql &= "       ,[TemplateMessage] = ? "
        msql &= "  WHERE [TemplateID] = ?"

        Dim mSqlCommand As New OdbcCommand(msql)
        mSqlCommand.Parameters.AddWithValue("@TemplateName", If(TextTemplate.Title, String.Empty))
        mSqlCommand.Parameters.AddWithValue("@TemplateMessage", If(TextTemplate.Description, String.Empty))
        mSqlCommand.Parameters.AddWithValue("@TemplateID", TextTemplate.ID)

        _DatabaseConnection.Execute(mSqlCommand)

    End Sub

    ''' <summary>
    ''' Estimates distance per day since a vehicle's lowest recorded reading. Each posted history
    ''' row with a nonzero reading contributes the larger of MileageIn and MileageOut. The ascending
    ''' ORDER BY with TOP 1 selects the smallest such value, together with its PostedDate.
    ''' </summary>
    Public Overrides Function GetVehicleOdometerPerDay(Vehicle As VehicleItem, CurrentOdometer As Integer) As Integer
        Dim mResult As Integer = 0
        If Not IsNumeric(Vehicle.VehicleID) Then Return mResult
        Dim mSQL As String = String.Empty

        mSQL &= "   SELECT TOP 1 Odom = CASE WHEN ISNULL(MileageIn, 0) > ISNULL(MileageOut, 0) THEN ISNULL(MileageIn, 0) ELSE ISNULL(MileageOut, 0) END, PostedDate as DatePosted"
        mSQL &= "  FROM ERCHistory WHERE (ISNULL(MileageIn, 0) <> 0 OR ISNULL(MileageOut, 0) <> 0) AND PostedDate IS NOT NULL  AND VehicleID =  {0}"
        mSQL &= "  ORDER BY CASE WHEN ISNULL(MileageIn, 0) > ISNULL(MileageOut, 0) THEN ISNULL(MileageIn, 0) ELSE ISNULL(MileageOut, 0) END"

        mSQL = String.Format(mSQL, Vehicle.VehicleID)

        Dim mResultsTable As DataTable = _DatabaseConnection.FillDataTable(mSQL)

        Dim mHistoricalOdomReading As Integer
        Dim mHistoricalOdomDate As Date
        Dim mTodayOdomReading As Integer
        Dim mTodayDate As Date
        Dim mDateDifference As Integer
        Dim mOdomDifference As Integer

        ' When there is no usable history, when the posted date is today or later, or when the
        ' difference is negative, the result is 0.
        If mResultsTable.Rows.Count > 0 Then
            mHistoricalOdomReading = mResultsTable.Rows(0)("Odom")
            mHistoricalOdomDate = mResultsTable.Rows(0)("DatePosted")
            mTodayOdomReading = CurrentOdometer
            mTodayDate = Date.Today()
            mDateDifference = DateDiff(DateInterval.Day, mHistoricalOdomDate, mTodayDate)
            mOdomDifference = mTodayOdomReading - mHistoricalOdomReading

            If mDateDifference > 0 Then
                ' CInt rounds halves to the even value. For example, a reading of 40000 posted 100
                ' days ago with a current reading of 43050 gives 3050 / 100 = 30.5, which CInt
                ' rounds to 30.
                mResult = CInt(mOdomDifference / mDateDifference)
                If mResult < 0 Then mResult = 0
            End If
        End If
        Return mResult
    End Function
End Class
