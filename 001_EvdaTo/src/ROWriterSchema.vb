Imports System.Data.Odbc

''' <summary>
''' Statements on the R.O. Writer schema that the Access (ShopManagementROWriter) and the SQL
''' Server (ShopManagementROWriterSQL) backends share; Now is the dialect's current-time function.
''' </summary>
Friend Module ROWriterSchema

    ''' <summary>
    ''' The customers matching every filled field: names, company and e-mail as prefixes, the phone
    ''' in any of the six slots as GetCustomersFromPhone matches it. Nothing when no field is filled.
    ''' </summary>
    Friend Function FindCustomers(Backend As ShopManagement, Parameters As CustomerSearchParameters) As List(Of CustomerItem)
        Dim Customers As New List(Of CustomerItem)
        Dim Command As New OdbcCommand
        Dim Where As String = String.Empty

        If Not String.IsNullOrEmpty(Parameters.CustomerId) Then
            Where &= " AND CUST_NO = ?"
            Command.Parameters.AddWithValue("@CUST_NO", Parameters.CustomerId)
        End If
        For Each Field As KeyValuePair(Of String, String) In New Dictionary(Of String, String) From {
                {"FNAME", Parameters.FirstName}, {"LNAME", Parameters.LastName}, {"BNAME", Parameters.Company}, {"Email", Parameters.Email}}
            If Not String.IsNullOrEmpty(Field.Value) Then
                Where &= " AND " & Field.Key & " LIKE ?"
                Command.Parameters.AddWithValue("@" & Field.Key, Field.Value & "%")
            End If
        Next
        Dim Phone As New PhoneNumberItem With {.PhoneNumber = Utilities.RemoveNonNumeric(Parameters.PhoneNumber)}
        If Phone.PhoneNumber.Length = 10 Then
            Where &= " AND ("
            For Slot As Integer = 1 To 6
                Where &= If(Slot > 1, " OR ", String.Empty) & String.Format("(AC{0} = ? AND PHONE{0} = ?)", Slot)
                Command.Parameters.AddWithValue("@AC", Phone.GetAreaCode)
                Command.Parameters.AddWithValue("@PHONE", Phone.GetLast7(True))
            Next
            Where &= ")"
        End If
        If Where = String.Empty Then Return Customers

        Command.CommandText = "SELECT CUST_NO FROM Customer WHERE 1 = 1 " & Where & " ORDER BY LNAME, FNAME"
        For Each Row As DataRow In Backend.DatabaseConnection.FillDataTable(Command).Rows
            Dim Customer As CustomerItem = Backend.GetCustomer(New CustomerItem(CStr(Row("CUST_NO"))))
            If Customer IsNot Nothing Then Customers.Add(Customer)
        Next
        Return Customers
    End Function

    Friend Function CustomerOfVehicle(Backend As ShopManagement, Vehicle As VehicleItem) As CustomerItem
        If Vehicle Is Nothing OrElse Vehicle.VehicleID = String.Empty Then Return Nothing
        Dim Command As New OdbcCommand("SELECT CUST_NO FROM Vehicle WHERE VEH_NO = ?")
        Command.Parameters.AddWithValue("@VEH_NO", Vehicle.VehicleID)
        Dim CustomerID As Object = Backend.DatabaseConnection.Scalar(Command)
        If CustomerID Is Nothing OrElse IsDBNull(CustomerID) Then Return Nothing
        Return Backend.GetCustomer(New CustomerItem(CStr(CustomerID)))
    End Function

    ''' <summary>
    ''' A line item gives its own technicians; a work order gives those of each main labor line of
    ''' the open repair order.
    ''' </summary>
    Friend Function FindLineItemEmployees(Backend As ShopManagement, Parameters As LineItemEmployeeSearchParameters) As List(Of LineItemEmployeeItem)
        Dim Employees As New List(Of LineItemEmployeeItem)
        If Parameters.LineItem IsNot Nothing AndAlso Parameters.LineItem.LineItemID <> String.Empty Then
            Employees.AddRange(Backend.GetLineItemEmployees(Parameters.LineItem))
        ElseIf Parameters.WorkOrder IsNot Nothing AndAlso Parameters.WorkOrder.WorkOrderID <> String.Empty Then
            Dim Command As New OdbcCommand("SELECT row_GUID FROM Labor WHERE RO_NO = ? AND SubLabor = 0 AND ITEM_NO <> ''")
            Command.Parameters.AddWithValue("@RO_NO", Parameters.WorkOrder.WorkOrderID)
            For Each Row As DataRow In Backend.DatabaseConnection.FillDataTable(Command).Rows
                Employees.AddRange(Backend.GetLineItemEmployees(New LineItemItem With {.LineItemID = Row("row_GUID").ToString.Trim("{"c, "}"c), .WorkOrder = Parameters.WorkOrder}))
            Next
        End If
        Return Employees
    End Function

    ''' <summary>
    ''' Miles per day from the lowest reading (Odom, Closed) in Readings to CurrentOdometer today;
    ''' 0 without a reading, for a reading of today, or when the odometer went back.
    ''' </summary>
    Friend Function MilesPerDay(Readings As DataTable, CurrentOdometer As Integer) As Integer
        If Readings.Rows.Count = 0 Then Return 0
        Dim Days As Integer = DateDiff(DateInterval.Day, CDate(Readings.Rows(0)("Closed")), Date.Today)
        If Days <= 0 Then Return 0
        Return Math.Max(0, CInt((CurrentOdometer - CInt(Readings.Rows(0)("Odom"))) / Days))
    End Function

    ''' <summary>
    ''' The repair order open in R.O. Writer: the first number in its window title; Nothing when
    ''' none is open.
    ''' </summary>
    Friend Function WorkOrderOnScreen(Backend As ShopManagement) As WorkOrderItem
        For Each Program As Process In Process.GetProcesses()
            If Program.MainWindowTitle.Contains("R.O. Writer") Then
                Dim OrderNumber As String = Text.RegularExpressions.Regex.Match(Program.MainWindowTitle, "\d+").Value
                If OrderNumber <> String.Empty Then Return Backend.GetWorkOrder(New WorkOrderItem(OrderNumber))
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The odometer of the repair order on screen: out when set, else in; 0 without one.
    ''' </summary>
    Friend Function OdometerOnScreen(Backend As ShopManagement) As Integer
        Dim WorkOrder As WorkOrderItem = Backend.GetWorkOrderFromScreen()
        If WorkOrder Is Nothing Then Return 0
        Return If(WorkOrder.OdometerOut > 0, WorkOrder.OdometerOut, WorkOrder.OdometerIn)
    End Function

    ''' <summary>
    ''' Appoints keeps the time as its meridiem letter and the clock time, e.g. "P9:30".
    ''' </summary>
    Friend Function AppointmentTime(AppointmentDate As Date) As String
        Return AppointmentDate.ToString("tt", Globalization.CultureInfo.InvariantCulture).Substring(0, 1) & AppointmentDate.ToString("h:mm")
    End Function

    ''' <summary>
    ''' A due item for the vehicle, under a new row_GUID that becomes the recommendation's ID; a canned
    ''' job gives its operation code (category plus labor op, as GetRecommendations joins it).
    ''' </summary>
    Friend Function InsertDue(Backend As ShopManagement, Recommendation As RecommendationItem) As RecommendationItem
        Dim RowGuid As Guid = Guid.NewGuid
        Dim Command As New OdbcCommand("INSERT INTO Due (row_GUID, DUE_DATE, CHECK_DESC, CUST, VEH, OPERATION) VALUES (?, ?, ?, ?, ?, ?)")
        Command.Parameters.AddWithValue("@row_GUID", RowGuid)
        Command.Parameters.AddWithValue("@DUE_DATE", Recommendation.RecommendDate)
        Command.Parameters.AddWithValue("@CHECK_DESC", Recommendation.RecommendText)
        Command.Parameters.AddWithValue("@CUST", If(Recommendation.Customer Is Nothing, String.Empty, Recommendation.Customer.CustomerID))
        Command.Parameters.AddWithValue("@VEH", If(Recommendation.Vehicle Is Nothing, String.Empty, Recommendation.Vehicle.VehicleID))
        Command.Parameters.AddWithValue("@OPERATION", If(Recommendation.CannedJob Is Nothing, String.Empty, Recommendation.CannedJob.CategoryID & Recommendation.CannedJob.Name))
        Backend.DatabaseConnection.Execute(Command)
        Recommendation.RecommendationID = RowGuid.ToString
        Return Recommendation
    End Function

    Friend Function DeleteDue(RowGuid As Guid) As OdbcCommand
        Dim Command As New OdbcCommand("DELETE FROM Due WHERE row_GUID = ?")
        Command.Parameters.AddWithValue("@row_GUID", RowGuid)
        Return Command
    End Function

    Friend Function InsertTextMessage(TextMessage As TextMessageItem) As OdbcCommand
        Dim Command As New OdbcCommand("INSERT INTO BOT_Text_Transaction (PhoneNum, TextMessage, TimeSent, Direction, CustID, MsgGuid, CustName, MediaUrl) VALUES (?, ?, ?, ?, ?, ?, ?, ?)")
        Command.Parameters.AddWithValue("@PhoneNum", TextMessage.Phone)
        Command.Parameters.AddWithValue("@TextMessage", TextMessage.Message)
        Command.Parameters.AddWithValue("@TimeSent", TextMessage.TimeSent)
        Command.Parameters.AddWithValue("@Direction", TextMessageItem.DirectionToString(TextMessage.Direction))
        Command.Parameters.AddWithValue("@CustID", If(TextMessage.Customer Is Nothing, String.Empty, TextMessage.Customer.CustomerID))
        Command.Parameters.AddWithValue("@MsgGuid", TextMessage.MessageGuid)
        Command.Parameters.AddWithValue("@CustName", TextMessage.ContactName)
        Command.Parameters.AddWithValue("@MediaUrl", TextMessage.MediaUrl)
        Return Command
    End Function

    Friend Function UpdateTemplate(Template As TitleDescriptionItem) As OdbcCommand
        Dim Command As New OdbcCommand("UPDATE BOT_Text_Template SET TemplateName = ?, TemplateMessage = ? WHERE TemplateID = ?")
        Command.Parameters.AddWithValue("@TemplateName", Template.Title)
        Command.Parameters.AddWithValue("@TemplateMessage", Template.Description)
        Command.Parameters.AddWithValue("@TemplateID", Template.ID)
        Return Command
    End Function

    Friend Function BlackOutDates(Backend As ShopManagement) As List(Of Date)
        Dim Dates As New List(Of Date)
        For Each Row As DataRow In Backend.DatabaseConnection.FillDataTable("SELECT BlackOutDate FROM BOT_LSP_BlackOut ORDER BY BlackOutDate").Rows
            Dates.Add(CDate(Row("BlackOutDate")))
        Next
        Return Dates
    End Function

    Friend Function TextMessageTemplates(Backend As ShopManagement) As List(Of TitleDescriptionItem)
        Dim Templates As New List(Of TitleDescriptionItem)
        For Each Row As DataRow In Backend.DatabaseConnection.FillDataTable("SELECT * FROM BOT_Text_Template").Rows
            Templates.Add(New TitleDescriptionItem(Row("TemplateID").ToString, Row("TemplateName"), Row("TemplateMessage")))
        Next
        Return Templates
    End Function

    Friend Function InsertBlackOut(BlackOutDate As Date) As OdbcCommand
        Dim Command As New OdbcCommand("INSERT INTO BOT_LSP_BlackOut (BlackOutDate) VALUES (?)")
        Command.Parameters.AddWithValue("@BlackOutDate", BlackOutDate.Date)
        Return Command
    End Function

    ''' <summary>
    ''' Every blackout on that day, whatever its time.
    ''' </summary>
    Friend Function DeleteBlackOut(BlackOutDate As Date) As OdbcCommand
        Dim Command As New OdbcCommand("DELETE FROM BOT_LSP_BlackOut WHERE BlackOutDate >= ? AND BlackOutDate < ?")
        Command.Parameters.AddWithValue("@From", BlackOutDate.Date)
        Command.Parameters.AddWithValue("@To", BlackOutDate.Date.AddDays(1))
        Return Command
    End Function

    Friend Function InsertAutoPrint(CloudPrint As CloudPrintItem, Now As String) As OdbcCommand
        Dim Command As New OdbcCommand("INSERT INTO BOT_LSP_AutoPrint (PrintType, VehicleID, CurrentMiles, SelectedInterval, ComputerName, StickerData, DateTimeStamp) VALUES (?, ?, ?, ?, ?, ?, " & Now & ")")
        Command.Parameters.AddWithValue("@PrintType", CloudPrint.PrintType)
        Command.Parameters.AddWithValue("@VehicleID", CloudPrint.VehicleID)
        Command.Parameters.AddWithValue("@CurrentMiles", CloudPrint.CurrentMiles)
        Command.Parameters.AddWithValue("@SelectedInterval", CloudPrint.SelectedInterval)
        Command.Parameters.AddWithValue("@ComputerName", CloudPrint.ComputerName)
        Command.Parameters.AddWithValue("@StickerData", CloudPrint.StickerData)
        Return Command
    End Function

    Friend Function InsertTeamChat(TeamChat As TeamChatItem, Now As String) As OdbcCommand
        Dim Command As New OdbcCommand("INSERT INTO BOT_Mobile_TeamChat (SentFromUserID, SentToUserID, MessageText, DateTimeStamp, IsDeleted) VALUES (?, ?, ?, " & Now & ", 0)")
        Command.Parameters.AddWithValue("@SentFromUserID", TeamChat.SentFromUser.EmployeeID)
        Command.Parameters.AddWithValue("@SentToUserID", If(TeamChat.SentToUser IsNot Nothing, CObj(TeamChat.SentToUser.EmployeeID), DBNull.Value))
        Command.Parameters.AddWithValue("@MessageText", TeamChat.MessageText)
        Return Command
    End Function

End Module
