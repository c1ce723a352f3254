Imports MessagingToolkit.Barcode
Imports System.Text
Imports System.Web
Imports System.Drawing
Imports System.Drawing.Imaging


Partial Public Class ShopManagementMaxxTraxx
    Inherits ShopManagement

    Public Overrides Function GetShop() As ShopItem

        Dim CurrentShop As New ShopItem


        Dim SQL As String = String.Empty
        SQL &= " SELECT			ISNULL(CompanyName, '') AS ShopName,"
        SQL &= " 				LTRIM(RTRIM(ISNULL(Address1, '') + ' ' + ISNULL(Address2, ''))) AS [Address], "
        SQL &= " 				ISNULL(City, '') AS City, "
        SQL &= " 				ISNULL(State, '') AS State, "
        SQL &= " 				ISNULL(Zip, '') AS ZipCode, "
        SQL &= " 				ISNULL(Phone1, ISNULL(Phone2,'')) AS Phone"
        SQL &= " FROM           Setup"

        'GetResults
        Dim dtShop As DataTable = _DatabaseConnection.FillDataTable(SQL)

        If dtShop.Rows.Count = 1 Then
            With dtShop.Rows(0)
                CurrentShop.Name = CheckDbNull(.Item("ShopName"))
                CurrentShop.Address = CheckDbNull(.Item("Address"))
                CurrentShop.City = CheckDbNull(.Item("City"))
                CurrentShop.State = CheckDbNull(.Item("State"))
                CurrentShop.Zip = CheckDbNull(.Item("ZipCode"))
                CurrentShop.Phone = CheckDbNull(.Item("Phone"))

                'clean phone
                CurrentShop.Phone = Utilities.RemoveNonNumeric(CheckDbNull(CurrentShop.Phone))
            End With

        End If

        Return CurrentShop

    End Function
    Public Overrides Function GetShops() As List(Of ShopItem)
        Dim Shops As New List(Of ShopItem)

        Shops.Add(GetShop())

        Return Shops
    End Function

    Public Overrides Function GetPhoneDescriptions() As List(Of String)
        Dim phoneDescriptionList As New List(Of String)
        Dim SQLQuery As String
        SQLQuery = "SELECT * FROM PhoneTypes"

        Dim results As DataTable = _DatabaseConnection.FillDataTable(SQLQuery)

        For Each row As DataRow In results.Rows
            phoneDescriptionList.Add(row("Description"))
        Next

        Return phoneDescriptionList
    End Function
    Public Overrides Function GetCustomerPhones(Customer As CustomerItem) As List(Of PhoneNumberItem)
        'Phones contains ID, PhtID, OwnerID, Phone, and Extension. PhoneTypes contains ID and Description
        Dim StandardPhoneList As New List(Of PhoneNumberItem)
        Dim SQL As String = String.Empty
        SQL &= " SELECT		Phones.ID AS PhoneID, " & vbCrLf
        SQL &= " 			PhoneTypes.ID AS PhoneTypeID, " & vbCrLf
        SQL &= " 			Customers.ID AS CustomerID, " & vbCrLf
        SQL &= " 			Phones.Phone AS PhoneNumber, " & vbCrLf
        SQL &= " 			ISNULL(Phones.Extension, '') AS Extension," & vbCrLf
        SQL &= " 			PhoneTypes.Description AS PhoneType" & vbCrLf
        SQL &= " FROM           Phones INNER JOIN" & vbCrLf
        SQL &= "                PhoneTypes ON Phones.PhtID = PhoneTypes.ID INNER JOIN" & vbCrLf
        SQL &= "                Customers ON Phones.OwnerID = Customers.ID" & vbCrLf
        SQL &= " WHERE			Customers.ID = '{0}'" & vbCrLf

        Dim PhoneResults As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, Utilities.Parameter(Customer.CustomerID)))
        For Each row As DataRow In PhoneResults.Rows
            Dim _PhoneNumberItem As New PhoneNumberItem
            _PhoneNumberItem.PhoneID = row.Item("PhoneID")
            _PhoneNumberItem.PhoneType = row.Item("PhoneType")
            _PhoneNumberItem.Extension = row.Item("Extension")
            _PhoneNumberItem.PhoneNumber = Utilities.RemoveNonNumeric(row.Item("PhoneNumber"))

            If _PhoneNumberItem.PhoneType = Settings("BOT.MessageManager.sMobileTitle1") Then
                _PhoneNumberItem.IsPrimarySMS = True
            ElseIf _PhoneNumberItem.PhoneType = Settings("BOT.MessageManager.sMobileTitle2") Then
                _PhoneNumberItem.IsSecondarySMS = True
            End If

            StandardPhoneList.Add(_PhoneNumberItem)
        Next


        Return StandardPhoneList
    End Function

    Public Overrides Function InsertTextMessageTransaction(TextMessage As TextMessageItem) As Boolean

        Dim SQL As String
        If TextMessage.Customer Is Nothing OrElse TextMessage.Customer.CustomerID = String.Empty Then TextMessage.Customer = New CustomerItem("NULL")

        SQL = String.Empty


        SQL &= " INSERT INTO dbo.BOT_Text_Transaction (PhoneNum, TextMessage, TimeSent, Direction, CustID, msgGUID, CustName, MediaUrl)"

        SQL &= " VALUES('{0}','{1}','{2}','{3}',{4},'{5}','{6}','{7}')"

        Dim CustomerIDValue As String = If(TextMessage.Customer.CustomerID = "NULL", "NULL", "'" & Utilities.Parameter(TextMessage.Customer.CustomerID) & "'")

        SQL = String.Format(SQL, Utilities.Parameter(TextMessage.Phone), Utilities.Parameter(TextMessage.Message), TextMessage.TimeSent.ToString("s"), TextMessageItem.DirectionToString(TextMessage.Direction), CustomerIDValue, TextMessage.MessageGuid, Utilities.Parameter(TextMessage.ContactName), Utilities.Parameter(TextMessage.MediaUrl))

        _DatabaseConnection.Execute(SQL)

        Return True
    End Function
    ''' <summary>
    ''' This method changes the appointment with the specified information. 
    ''' Currenty limited implementation. Only notes and the date and time can be changed.
    ''' </summary>
    ''' <param name="Appointment">The user object specifying the changes to be made.</param>
    Public Overrides Sub UpdateAppointment(Appointment As AppointmentItem)
        Dim SQLQuery As String = "UPDATE Schedule SET [Notes] = ?, AppointmentDate = dbo.BOT_SQLToMaxxTraxxDate(?), AppointmentTime =  dbo.SQLToMaxxTraxxTime(?) WHERE ID = ?"

        Dim Command As New Odbc.OdbcCommand(SQLQuery)

        Command.Parameters.AddWithValue("@Notes", Utilities.Truncate(Appointment.Note, 297))
        Command.Parameters.AddWithValue("@AppointmentDate", Appointment.AppointmentDate.ToString("s"))
        Command.Parameters.AddWithValue("@AppointmentTime", Appointment.AppointmentDate.ToString("s"))
        Command.Parameters.AddWithValue("@ID", Appointment.AppointmentID)

        _DatabaseConnection.Execute(Command)
    End Sub
    Public Overrides Function GetTextMessageTemplates() As List(Of TitleDescriptionItem)

        Dim MessageTemplates As New List(Of TitleDescriptionItem)

        Dim SQLQuery As String
        SQLQuery = "SELECT * FROM dbo.BOT_Text_Template  "

        Dim results As DataTable = _DatabaseConnection.FillDataTable(SQLQuery)

        For Each row As DataRow In results.Rows
            Dim RowItem As New TitleDescriptionItem(row("TemplateID").ToString, CStr(row("TemplateName")), CStr(row("TemplateMessage")))

            MessageTemplates.Add(RowItem)
        Next

        Return MessageTemplates
    End Function

    Public Overrides Function GetTextMessageTempate(ByRef TemplateID As String) As TitleDescriptionItem

        Dim SQLQuery As String
        SQLQuery = "select * from dbo.BOT_Text_Template where templateid = '" & Utilities.Parameter(TemplateID) & "'"

        Dim results As DataTable = _DatabaseConnection.FillDataTable(SQLQuery)

        If results.Rows.Count > 0 Then
            Return New TitleDescriptionItem(CStr(results.Rows(0)("TemplateID")), CStr(results.Rows(0)("TemplateName")), CStr(results.Rows(0)("TemplateMessage")))
        Else
            Return Nothing
        End If


    End Function

    Public Overrides Function InsertTextMessageTemplate(TextTemplate As TitleDescriptionItem) As Integer
        Dim SQL = String.Empty
        SQL &= " INSERT INTO dbo.BOT_Text_Template(TemplateName, TemplateMessage) "
        SQL &= " VALUES('{0}', '{1}') "
        SQL &= " SELECT SCOPE_IDENTITY(); "
        SQL = String.Format(SQL, Utilities.Parameter(TextTemplate.Title), Utilities.Parameter(TextTemplate.Description))
        Return _DatabaseConnection.Scalar(SQL)
    End Function

    Public Overrides Sub UpdateTextMessageTemplate(TextTemplate As TitleDescriptionItem)
        Dim SQL = String.Empty
        SQL &= " UPDATE [dbo].[BOT_Text_Template]"
        SQL &= "    SET [TemplateName] = '{1}' "
        SQL &= "       ,[TemplateMessage] = '{2}' "
        SQL &= "  WHERE [TemplateID] = '{0}'"
        SQL = String.Format(SQL, Utilities.Parameter(TextTemplate.ID), Utilities.Parameter(TextTemplate.Title), Utilities.Parameter(TextTemplate.Description))
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub DeleteTextMessageTemplate(inID As String)
        Dim SQL As String
        SQL = "DELETE FROM dbo.BOT_Text_Template WHERE TemplateID = '" & Utilities.Parameter(inID) & "'"
        _DatabaseConnection.Execute(SQL)
    End Sub

#Region "Mobile"
    Public Overrides Function GetTeamChat(CurrentUser As EmployeeItem, ChattingWithEmployee As EmployeeItem) As String

        Dim SQL As String = String.Empty
        If ChattingWithEmployee Is Nothing Then
            SQL &= "                                            SELECT      ISNULL(Customers.FirstName, '') + ' ' +  ISNULL(Customers.LastName, '')   AS SentFromUserName,"
            SQL &= "                                                ISNULL(CAST(BOT_Mobile_TeamChat.SentFromUserID AS nvarchar(50)), -1) AS SentFromUserID,"
            SQL &= "                                                ISNULL(BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
            SQL &= "                                                ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
            SQL &= "                                                CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
            SQL &= "                                                BOT_Mobile_TeamChat.DateTimeStamp"
            SQL &= "                                            FROM            BOT_Mobile_TeamChat LEFT OUTER JOIN"
            SQL &= "                                                                        Employees ON BOT_Mobile_TeamChat.SentFromUserID = Employees.ID LEFT OUTER JOIN"
            SQL &= " 									   Customers ON Employees.CusID = Customers.ID"
            SQL &= "                                            WHERE BOT_Mobile_TeamChat.IsDeleted <> 1 AND  DateTimeStamp >= DATEADD(WEEK, -1, GETDATE())"
            SQL &= "                                                        AND SentToUserID IS NULL"
            SQL &= "                                            ORDER BY DateTimeStamp"
        Else
            SQL &= " 			                   DECLARE @CurrentUserID varchar(6)"
            SQL &= "                                DECLARE @ChattingWithUserID varchar(6)"
            SQL &= "                                SET @CurrentUserID = '{0}'"
            SQL &= "                                SET @ChattingWithUserID = '{1}'"
            SQL &= "                                            SELECT    ISNULL(Customers.FirstName, '') + ' ' +  ISNULL(Customers.LastName, '') AS SentFromUserName,"
            SQL &= "                                                ISNULL(CAST(BOT_Mobile_TeamChat.SentFromUserID AS nvarchar(50)), -1) AS SentFromUserID,"
            SQL &= "                                                ISNULL(BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
            SQL &= "                                                ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
            SQL &= "                                                CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
            SQL &= "                                                BOT_Mobile_TeamChat.DateTimeStamp"
            SQL &= "                                            FROM            BOT_Mobile_TeamChat LEFT OUTER JOIN"
            SQL &= "                                                                        Employees ON BOT_Mobile_TeamChat.SentFromUserID = Employees.ID LEFT OUTER JOIN"
            SQL &= " 									   Customers ON Employees.CusID = Customers.ID"
            SQL &= "                                            WHERE BOT_Mobile_TeamChat.IsDeleted <> 1 AND  DateTimeStamp >= DATEADD(WEEK, -1, GETDATE()) "
            SQL &= "                                                        AND ("
            SQL &= "                                                                (SentFromUserID = @ChattingWithUserID AND SentToUserID = @CurrentUserID)"
            SQL &= "                                                                    OR"
            SQL &= "                                                                 (SentFromUserID = @CurrentUserID AND SentToUserID = @ChattingWithUserID)"
            SQL &= "                                                        )"
            SQL &= "                                            ORDER BY DateTimeStamp"
            SQL = String.Format(SQL, Utilities.Parameter(CurrentUser.EmployeeID), Utilities.Parameter(ChattingWithEmployee.EmployeeID))
        End If


        Dim ChatBuilder As New StringBuilder

        'GetResults
        Dim dtChatting As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each row As DataRow In dtChatting.Rows
            Dim NewMessage As New TeamChatItem(row)
            ChatBuilder.Append(NewMessage.CreateChatMessage())
        Next

        Return ChatBuilder.ToString

    End Function

    Public Overrides Function GetTeamChatMostRecent() As TeamChatItem

        Dim MostRecentChat As New TeamChatItem


        Dim SQL As String = String.Empty

        SQL &= " SELECT    TOP 1 TeamChatID, SentFromUserID, SentToUserID, MessageText, DateTimeStamp, ISNULL(Customers.FirstName, '') + ' ' +  ISNULL(Customers.LastName, '')  AS SentFromUserName"
        SQL &= "   FROM dbo.BOT_Mobile_TeamChat LEFT OUTER JOIN"
        SQL &= "        dbo.Employees ON dbo.BOT_Mobile_TeamChat.SentFromUserID = dbo.Employees.ID LEFT OUTER JOIN"
        SQL &= " 		 Customers ON Employees.CusID = Customers.ID"
        SQL &= "   WHERE BOT_Mobile_TeamChat.IsDeleted = 0  "
        SQL &= "   ORDER BY DateTimeStamp DESC"

        'GetResults
        Dim dtMostRecent As DataTable = _DatabaseConnection.FillDataTable(SQL)


        If dtMostRecent.Rows.Count > 0 Then
            MostRecentChat.TeamChatID = dtMostRecent.Rows(0)("TeamChatID")
            If CheckDbNull(dtMostRecent.Rows(0)("SentFromUserID"), String.Empty).ToString <> String.Empty Then
                MostRecentChat.SentFromUser = New EmployeeItem(dtMostRecent.Rows(0)("SentFromUserID").ToString)
                MostRecentChat.SentFromUser.Name = CheckDbNull(dtMostRecent.Rows(0)("SentFromUserName"))
            End If

            If CheckDbNull(dtMostRecent.Rows(0)("SentToUserID"), String.Empty).ToString <> String.Empty Then
                MostRecentChat.SentToUser = New EmployeeItem(CStr(dtMostRecent.Rows(0)("SentToUserID")))
            End If

            MostRecentChat.MessageText = CheckDbNull(dtMostRecent.Rows(0)("MessageText"))
            MostRecentChat.DateTimeStamp = CheckDbNull(dtMostRecent.Rows(0)("DateTimeStamp"), Date.Now())
        End If

        Return MostRecentChat

    End Function

    Public Overrides Sub InsertTeamChat(TeamChat As TeamChatItem)

        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO  BOT_Mobile_TeamChat (SentFromUserID, SentToUserID, MessageText, DateTimeStamp )"
        SQL &= "      VALUES  (?, ?, ?, GETDATE())"

        Dim Command As New Odbc.OdbcCommand(SQL)

        Command.Parameters.AddWithValue("@SentFromUserID", TeamChat.SentFromUser.EmployeeID)
        Command.Parameters.AddWithValue("@SentToUserID", If(TeamChat.SentToUser IsNot Nothing, TeamChat.SentToUser.EmployeeID, DBNull.Value))
        Command.Parameters.AddWithValue("@MessageText", TeamChat.MessageText)

        _DatabaseConnection.Execute(Command)

    End Sub

#End Region
    Public Overrides Function GetEmployees() As List(Of EmployeeItem)

        Dim EmployeeList As New List(Of EmployeeItem)

        Dim SQL As String = String.Empty
        SQL &= " SELECT			Employees.ID AS EmployeeID, "
        SQL &= " 				ISNULL(Employees.JobTitle, '') AS Description, "
        SQL &= " 				LTRIM(RTRIM(ISNULL(Customers.LastName, ''))) AS LastName,"
        SQL &= " 				LTRIM(RTRIM(ISNULL(Customers.FirstName, ''))) AS FirstName"
        SQL &= " FROM            Employees INNER JOIN"
        SQL &= "                 Customers ON Employees.CusID = Customers.ID"
        SQL &= " WHERE			Employees.IsActive = 1 "
        SQL &= " ORDER BY LTRIM(RTRIM(ISNULL(Customers.LastName, ''))), LTRIM(RTRIM(ISNULL(Customers.FirstName, '')))"

        Dim results As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each row As DataRow In results.Rows
            Dim NewEmployee As New EmployeeItem
            NewEmployee.FirstName = row("FirstName")
            NewEmployee.LastName = row("LastName")
            NewEmployee.Name = NewEmployee.LastName & ", " & NewEmployee.FirstName
            NewEmployee.EmployeeID = row("EmployeeID")
            EmployeeList.Add(NewEmployee)
        Next

        Return EmployeeList
    End Function

    Public Overrides Function GetVehicleOdometerPerDay(Vehicle As VehicleItem, CurrentOdometer As Integer) As Integer
        Dim dt As DataTable
        Dim Odom As Integer
        Dim DatePosted As Date
        Dim OdomPerDay = 0, VehOdom As Integer, totDays As Integer, totOdom As Integer

        Dim SQL As String = String.Empty
        SQL &= " SELECT TOP 1 Odom =	CASE WHEN ISNULL(Mileage, 0) > ISNULL(MileageOut, 0) THEN ISNULL(Mileage, 0) ELSE ISNULL(MileageOut, 0) END,"
        SQL &= " 					 dbo.MaxxTraxxToSQLDateTime(InvoiceHeader.CreateDate, 0) AS DatePosted"
        SQL &= " FROM				InvoiceHeader"
        SQL &= " WHERE				(ISNULL(Mileage, 0) <> 0 OR "
        SQL &= " 					ISNULL(MileageOut, 0) <> 0) AND "
        SQL &= " 					InvoiceHeader.InvoiceDate IS NOT NULL AND "
        SQL &= " 					VehID = '{0}'"
        SQL &= " ORDER BY CASE WHEN Mileage > MileageOut THEN Mileage ELSE MileageOut END"

        SQL = String.Format(SQL, Utilities.Parameter(Vehicle.VehicleID))

        dt = _DatabaseConnection.FillDataTable(SQL)
        If dt.Rows.Count > 0 Then
            Odom = CType(dt.Rows(0)("Odom"), Integer)
            DatePosted = CType(dt.Rows(0)("DatePosted"), Date)
            VehOdom = CurrentOdometer
            Dim CurrentDate As DateTime = Date.Today
            totDays = DateDiff(DateInterval.Day, DatePosted, CurrentDate)
            totOdom = VehOdom - Odom
            If totDays > 0 Then
                OdomPerDay = CInt(totOdom / totDays)
                If OdomPerDay < 0 Then OdomPerDay = 0
            End If
        End If
        Return OdomPerDay
    End Function


End Class
