Imports MessagingToolkit.Barcode
Imports System.Text
Imports System.Web
Imports System.Drawing
Imports System.Drawing.Imaging


Partial Public Class ShopManagementMaxxTraxx
    Inherits ShopManagement

    Public Overrides Function GetShop() As ShopItem

        Dim CurrentShop As New ShopItem


        Dim SqlG As String = String.Empty
        SqlG &= " SELECT			ISNULL(CompanyName, '') AS ShopName,"
        SqlG &= " 				LTRIM(RTRIM(ISNULL(Address1, '') + ' ' + ISNULL(Address2, ''))) AS [Address], "
        SqlG &= " 				ISNULL(City, '') AS City, "
        SqlG &= " 				ISNULL(State, '') AS State, "
        SqlG &= " 				ISNULL(Zip, '') AS ZipCode, "
        SqlG &= " 				ISNULL(Phone1, ISNULL(Phone2,'')) AS Phone"
        SqlG &= " FROM           Setup"

        'GetResults
        Dim dtShop As DataTable = _DatabaseConnection.FillDataTable(SqlG)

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
        Dim bolist As New List(Of ShopItem)

        bolist.Add(GetShop())

        Return bolist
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
        Dim SqlGcp As String = String.Empty
        SqlGcp &= " SELECT		Phones.ID AS PhoneID, " & vbCrLf
        SqlGcp &= " 			PhoneTypes.ID AS PhoneTypeID, " & vbCrLf
        SqlGcp &= " 			Customers.ID AS CustomerID, " & vbCrLf
        SqlGcp &= " 			Phones.Phone AS PhoneNumber, " & vbCrLf
        SqlGcp &= " 			ISNULL(Phones.Extension, '') AS Extension," & vbCrLf
        SqlGcp &= " 			PhoneTypes.Description AS PhoneType" & vbCrLf
        SqlGcp &= " FROM           Phones INNER JOIN" & vbCrLf
        SqlGcp &= "                PhoneTypes ON Phones.PhtID = PhoneTypes.ID INNER JOIN" & vbCrLf
        SqlGcp &= "                Customers ON Phones.OwnerID = Customers.ID" & vbCrLf
        SqlGcp &= " WHERE			Customers.ID = '{0}'" & vbCrLf

        Dim PhoneResults As DataTable = _DatabaseConnection.FillDataTable(String.Format(SqlGcp, Utilities.Parameter(Customer.CustomerID)))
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

        Dim Success As Boolean = False

        Dim sqlTT As String
        If TextMessage.Customer Is Nothing OrElse TextMessage.Customer.CustomerID = String.Empty Then TextMessage.Customer = New CustomerItem("NULL")

        sqlTT = String.Empty


        sqlTT &= " INSERT INTO dbo.BOT_Text_Transaction (PhoneNum, TextMessage, TimeSent, Direction, CustID, msgGUID, CustName, MediaUrl)"

        sqlTT &= " VALUES('{0}','{1}','{2}','{3}',{4},'{5}','{6}','{7}')"

        Dim CustomerIDValue As String = If(TextMessage.Customer.CustomerID = "NULL", "NULL", "'" & Utilities.Parameter(TextMessage.Customer.CustomerID) & "'")

        sqlTT = String.Format(sqlTT, Utilities.Parameter(TextMessage.Phone), Utilities.Parameter(TextMessage.Message), TextMessage.TimeSent.ToString("s"), TextMessageItem.DirectionToString(TextMessage.Direction), CustomerIDValue, TextMessage.MessageGuid, Utilities.Parameter(TextMessage.ContactName), Utilities.Parameter(TextMessage.MediaUrl))

        _DatabaseConnection.Execute(sqlTT)

        Success = True

        Return Success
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
            Dim RowItem As New TitleDescriptionItem(CStr(results.Rows(0)("TemplateID")), CStr(results.Rows(0)("TemplateName")), CStr(results.Rows(0)("TemplateMessage")))
            Return RowItem
        Else
            Return Nothing
        End If


    End Function

    Public Overrides Function InsertTextMessageTemplate(TextTemplate As TitleDescriptionItem) As Integer
        Dim StrSqlTT = String.Empty
        StrSqlTT &= " INSERT INTO dbo.BOT_Text_Template(TemplateName, TemplateMessage) "
        StrSqlTT &= " VALUES('{0}', '{1}') "
        StrSqlTT &= " SELECT SCOPE_IDENTITY(); "
        StrSqlTT = String.Format(StrSqlTT, Utilities.Parameter(TextTemplate.Title), Utilities.Parameter(TextTemplate.Description))
        Return _DatabaseConnection.Scalar(StrSqlTT)
    End Function

    Public Overrides Sub UpdateTextMessageTemplate(TextTemplate As TitleDescriptionItem)
        Dim StrSqlTT = String.Empty
        StrSqlTT &= " UPDATE [dbo].[BOT_Text_Template]"
        StrSqlTT &= "    SET [TemplateName] = '{1}' "
        StrSqlTT &= "       ,[TemplateMessage] = '{2}' "
        StrSqlTT &= "  WHERE [TemplateID] = '{0}'"
        StrSqlTT = String.Format(StrSqlTT, Utilities.Parameter(TextTemplate.ID), Utilities.Parameter(TextTemplate.Title), Utilities.Parameter(TextTemplate.Description))
        _DatabaseConnection.Execute(StrSqlTT)
    End Sub

    Public Overrides Sub DeleteTextMessageTemplate(inID As String)
        Dim SqlStl As String
        SqlStl = "DELETE FROM dbo.BOT_Text_Template WHERE TemplateID = '" & Utilities.Parameter(inID) & "'"
        _DatabaseConnection.Execute(SqlStl)
    End Sub

#Region "Mobile"
    Public Overrides Function GetTeamChat(CurrentUser As EmployeeItem, ChattingWithEmployee As EmployeeItem) As String

        Dim SqlGtc As String = String.Empty
        If ChattingWithEmployee Is Nothing Then
            SqlGtc &= "                                            SELECT      ISNULL(Customers.FirstName, '') + ' ' +  ISNULL(Customers.LastName, '')   AS SentFromUserName,"
            SqlGtc &= "                                                ISNULL(CAST(BOT_Mobile_TeamChat.SentFromUserID AS nvarchar(50)), -1) AS SentFromUserID,"
            SqlGtc &= "                                                ISNULL(BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
            SqlGtc &= "                                                ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
            SqlGtc &= "                                                CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
            SqlGtc &= "                                                BOT_Mobile_TeamChat.DateTimeStamp"
            SqlGtc &= "                                            FROM            BOT_Mobile_TeamChat LEFT OUTER JOIN"
            SqlGtc &= "                                                                        Employees ON BOT_Mobile_TeamChat.SentFromUserID = Employees.ID LEFT OUTER JOIN"
            SqlGtc &= " 									   Customers ON Employees.CusID = Customers.ID"
            SqlGtc &= "                                            WHERE BOT_Mobile_TeamChat.IsDeleted <> 1 AND  DateTimeStamp >= DATEADD(WEEK, -1, GETDATE())"
            SqlGtc &= "                                                        AND SentToUserID IS NULL"
            SqlGtc &= "                                            ORDER BY DateTimeStamp"
        Else
            SqlGtc &= " 			                   DECLARE @CurrentUserID varchar(6)"
            SqlGtc &= "                                DECLARE @ChattingWithUserID varchar(6)"
            SqlGtc &= "                                SET @CurrentUserID = '{0}'"
            SqlGtc &= "                                SET @ChattingWithUserID = '{1}'"
            SqlGtc &= "                                            SELECT    ISNULL(Customers.FirstName, '') + ' ' +  ISNULL(Customers.LastName, '') AS SentFromUserName,"
            SqlGtc &= "                                                ISNULL(CAST(BOT_Mobile_TeamChat.SentFromUserID AS nvarchar(50)), -1) AS SentFromUserID,"
            SqlGtc &= "                                                ISNULL(BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
            SqlGtc &= "                                                ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
            SqlGtc &= "                                                CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
            SqlGtc &= "                                                BOT_Mobile_TeamChat.DateTimeStamp"
            SqlGtc &= "                                            FROM            BOT_Mobile_TeamChat LEFT OUTER JOIN"
            SqlGtc &= "                                                                        Employees ON BOT_Mobile_TeamChat.SentFromUserID = Employees.ID LEFT OUTER JOIN"
            SqlGtc &= " 									   Customers ON Employees.CusID = Customers.ID"
            SqlGtc &= "                                            WHERE BOT_Mobile_TeamChat.IsDeleted <> 1 AND  DateTimeStamp >= DATEADD(WEEK, -1, GETDATE()) "
            SqlGtc &= "                                                        AND ("
            SqlGtc &= "                                                                (SentFromUserID = @ChattingWithUserID AND SentToUserID = @CurrentUserID)"
            SqlGtc &= "                                                                    OR"
            SqlGtc &= "                                                                 (SentFromUserID = @CurrentUserID AND SentToUserID = @ChattingWithUserID)"
            SqlGtc &= "                                                        )"
            SqlGtc &= "                                            ORDER BY DateTimeStamp"
            SqlGtc = String.Format(SqlGtc, Utilities.Parameter(CurrentUser.EmployeeID), Utilities.Parameter(ChattingWithEmployee.EmployeeID))
        End If


        Dim ChatBuilder As New StringBuilder

        'GetResults
        Dim dtChatting As DataTable = _DatabaseConnection.FillDataTable(SqlGtc)

        For Each row As DataRow In dtChatting.Rows
            Dim NewMessage As New TeamChatItem(row)
            ChatBuilder.Append(NewMessage.CreateChatMessage())
        Next

        Dim completeMessage As String = ChatBuilder.ToString

        Return completeMessage

    End Function

    Public Overrides Function GetTeamChatMostRecent() As TeamChatItem

        Dim LastMessagePostedTime As New TeamChatItem


        Dim SqlGtcmr As String = String.Empty

        SqlGtcmr &= " SELECT    TOP 1 TeamChatID, SentFromUserID, SentToUserID, MessageText, DateTimeStamp, ISNULL(Customers.FirstName, '') + ' ' +  ISNULL(Customers.LastName, '')  AS SentFromUserName"
        SqlGtcmr &= "   FROM dbo.BOT_Mobile_TeamChat LEFT OUTER JOIN"
        SqlGtcmr &= "        dbo.Employees ON dbo.BOT_Mobile_TeamChat.SentFromUserID = dbo.Employees.ID LEFT OUTER JOIN"
        SqlGtcmr &= " 		 Customers ON Employees.CusID = Customers.ID"
        SqlGtcmr &= "   WHERE BOT_Mobile_TeamChat.IsDeleted = 0  "
        SqlGtcmr &= "   ORDER BY DateTimeStamp DESC"

        'GetResults
        Dim dtMostRecent As DataTable = _DatabaseConnection.FillDataTable(SqlGtcmr)


        If dtMostRecent.Rows.Count > 0 Then
            LastMessagePostedTime.TeamChatID = dtMostRecent.Rows(0)("TeamChatID")
            If CheckDbNull(dtMostRecent.Rows(0)("SentFromUserID"), String.Empty).ToString <> String.Empty Then
                LastMessagePostedTime.SentFromUser = New EmployeeItem(dtMostRecent.Rows(0)("SentFromUserID").ToString)
                LastMessagePostedTime.SentFromUser.Name = CheckDbNull(dtMostRecent.Rows(0)("SentFromUserName"))
            End If

            If CheckDbNull(dtMostRecent.Rows(0)("SentToUserID"), String.Empty).ToString <> String.Empty Then
                LastMessagePostedTime.SentToUser = New EmployeeItem(CStr(dtMostRecent.Rows(0)("SentToUserID")))
            End If

            LastMessagePostedTime.MessageText = CheckDbNull(dtMostRecent.Rows(0)("MessageText"))
            LastMessagePostedTime.DateTimeStamp = CheckDbNull(dtMostRecent.Rows(0)("DateTimeStamp"), Date.Now())
        End If

        Return LastMessagePostedTime

    End Function

    Public Overrides Sub InsertTeamChat(TeamChat As TeamChatItem)

        Dim SqlItc As String = String.Empty
        SqlItc &= " INSERT INTO  BOT_Mobile_TeamChat (SentFromUserID, SentToUserID, MessageText, DateTimeStamp )"
        SqlItc &= "      VALUES  (?, ?, ?, GETDATE())"

        Dim Command As New Odbc.OdbcCommand(SqlItc)

        Command.Parameters.AddWithValue("@SentFromUserID", TeamChat.SentFromUser.EmployeeID)
        Command.Parameters.AddWithValue("@SentToUserID", If(TeamChat.SentToUser IsNot Nothing, TeamChat.SentToUser.EmployeeID, DBNull.Value))
        Command.Parameters.AddWithValue("@MessageText", TeamChat.MessageText)

        _DatabaseConnection.Execute(Command)

    End Sub

#End Region
    Public Overrides Function GetEmployees() As List(Of EmployeeItem)

        Dim EmployeeList As New List(Of EmployeeItem)

        Dim SQLm As String = String.Empty
        SQLm &= " SELECT			Employees.ID AS EmployeeID, "
        SQLm &= " 				ISNULL(Employees.JobTitle, '') AS Description, "
        SQLm &= " 				LTRIM(RTRIM(ISNULL(Customers.LastName, ''))) AS LastName,"
        SQLm &= " 				LTRIM(RTRIM(ISNULL(Customers.FirstName, ''))) AS FirstName"
        SQLm &= " FROM            Employees INNER JOIN"
        SQLm &= "                 Customers ON Employees.CusID = Customers.ID"
        SQLm &= " WHERE			Employees.IsActive = 1 "
        SQLm &= " ORDER BY LTRIM(RTRIM(ISNULL(Customers.LastName, ''))), LTRIM(RTRIM(ISNULL(Customers.FirstName, '')))"

        Dim results As DataTable = _DatabaseConnection.FillDataTable(SQLm)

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

        Dim SQLotpdo As String = String.Empty
        SQLotpdo &= " SELECT TOP 1 Odom =	CASE WHEN ISNULL(Mileage, 0) > ISNULL(MileageOut, 0) THEN ISNULL(Mileage, 0) ELSE ISNULL(MileageOut, 0) END,"
        SQLotpdo &= " 					 dbo.MaxxTraxxToSQLDateTime(InvoiceHeader.CreateDate, 0) AS DatePosted"
        SQLotpdo &= " FROM				InvoiceHeader"
        SQLotpdo &= " WHERE				(ISNULL(Mileage, 0) <> 0 OR "
        SQLotpdo &= " 					ISNULL(MileageOut, 0) <> 0) AND "
        SQLotpdo &= " 					InvoiceHeader.InvoiceDate IS NOT NULL AND "
        SQLotpdo &= " 					VehID = '{0}'"
        SQLotpdo &= " ORDER BY CASE WHEN Mileage > MileageOut THEN Mileage ELSE MileageOut END"

        SQLotpdo = String.Format(SQLotpdo, Utilities.Parameter(Vehicle.VehicleID))

        dt = _DatabaseConnection.FillDataTable(SQLotpdo)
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
