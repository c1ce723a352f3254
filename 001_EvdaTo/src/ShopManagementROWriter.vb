Imports System.Text

Partial Public Class ShopManagementROWriter
    Inherits ShopManagement





    ''' <summary>
    ''' Turns each row of a BOT_Text_Transaction result into one TextMessageItem, keeping row order,
    ''' so the caller's ORDER BY sets the list order; an empty table gives an empty list rather than
    ''' Nothing.
    ''' </summary>
    Private Function ParseTextMessageDataTable(Results As DataTable) As List(Of TextMessageItem)
        Dim ReturnValue As New List(Of TextMessageItem)
        For Each Row As DataRow In Results.Rows
            Dim TextMessage As New TextMessageItem
            TextMessage.Direction = TextMessageItem.DirectionFromString(Row.Item("direction"))
            ' The phonenum, textmessage and TimeSent columns are assigned with no DBNull check,
            ' unlike the four columns below, which each turn a null into an empty string.
            TextMessage.Phone = Row.Item("phonenum")
            TextMessage.Message = Row.Item("textmessage")
            TextMessage.TimeSent = Row.Item("TimeSent")
            ' A null CustID still yields a CustomerItem, with an empty ID, rather than Nothing.
            TextMessage.Customer = New CustomerItem(If(IsDBNull(Row.Item("CustID")), "", Row.Item("CustID").ToString))
            TextMessage.MessageGuid = If(IsDBNull(Row.Item("msgGuid")), "", Row.Item("msgGuid").ToString)
            TextMessage.ContactName = If(IsDBNull(Row.Item("CustName")), "", Row.Item("CustName").ToString)
            TextMessage.MediaUrl = If(IsDBNull(Row.Item("MediaUrl")), "", Row.Item("MediaUrl").ToString)
            ReturnValue.Add(TextMessage)
        Next

        Return ReturnValue
    End Function

    Public Overrides Function GetTextMessages(NumberOfMessages As Integer) As List(Of TextMessageItem)
        ' DISTINCT collapses fully identical rows. This query lists newest first, while the
        ' per-customer queries list oldest first.
        Dim SQL As String = "SELECT DISTINCT TOP {0}  *  from BOT_Text_Transaction ORDER BY TimeSent DESC"
        ' NumberOfMessages fills the TOP clause; for example, 20 yields "SELECT DISTINCT TOP 20  *
        ' from ...", which returns at most the 20 newest rows.
        SQL = String.Format(SQL, NumberOfMessages.ToString)

        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

    Public Overrides Function GetTextMessagesByCustomer(Customer As CustomerItem) As List(Of TextMessageItem)
        Dim SQL As String = "SELECT DISTINCT  *  from BOT_Text_Transaction Where CustID = '{0}' ORDER BY TimeSent ASC"
        ' The customer ID goes through Parameter and then sits inside single quotes, so it is
        ' compared as text.
        SQL = String.Format(SQL, Parameter(Customer.CustomerID))
        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

    Public Overrides Function GetTextMessagesByCustomerPhone(PhoneNumber As PhoneNumberItem) As List(Of TextMessageItem)
        Dim SQL As String = "SELECT DISTINCT  *  from BOT_Text_Transaction Where PhoneNum = '{0}' ORDER BY TimeSent ASC"
        ' The phone lookup matches the PhoneNum column and shares its ordering and row mapping
        ' with the customer lookup above.
        SQL = String.Format(SQL, Parameter(PhoneNumber.PhoneNumber))
        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

    ''' <summary>
    ''' TemplateID is passed ByRef but is never assigned here.
    ''' </summary>
    Public Overrides Function GetTextMessageTempate(ByRef TemplateID As String) As TitleDescriptionItem
        Dim ReturnValue As TitleDescriptionItem
        ' A non-numeric ID returns Nothing before any query runs. The ID is then appended as a
        ' bare number.
        If Not IsNumeric(TemplateID) Then Return Nothing
        Dim SQL As String = "select * from BOT_Text_Template where templateid = " & TemplateID
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        ' Only the first row is read if several share the ID; no rows at all returns Nothing, the
        ' same result as a non-numeric ID.
        If Results.Rows.Count > 0 Then
            ReturnValue = New TitleDescriptionItem(Results.Rows(0).Item("TemplateID"), Results.Rows(0).Item("TemplateName"), Results.Rows(0).Item("TemplateMessage"))
            Return ReturnValue
        Else
            Return Nothing
        End If
    End Function

End Class
