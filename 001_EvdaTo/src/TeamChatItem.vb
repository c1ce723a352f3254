''' <summary>
''' Holds one team chat message between two employees and renders it as an HTML fragment for a chat
''' window. A message is built either from sender, recipient and text, or from a database row that
''' supplies only the sender, text and timestamp. A plain text marker flags system messages.
''' </summary>
Public Class TeamChatItem
    Public Property TeamChatID As Integer
    Public Property SentFromUser As EmployeeItem = Nothing
    Public Property SentToUser As EmployeeItem = Nothing
    Public Property MessageText As String = String.Empty
    Public Property ImageUnique As String = String.Empty
    Public Property DateTimeStamp As DateTime

    Public Property IsDeleted As Boolean = False
    Public Property IsOutbound As Boolean = False

    Public Sub New()

    End Sub

    Public Sub New(SentFromUser As EmployeeItem, SentToUser As EmployeeItem, MessageText As String)
        Me.SentFromUser = SentFromUser
        Me.SentToUser = SentToUser
        Me.MessageText = MessageText
    End Sub

    ''' <summary>
    ''' Only sender ID and name, message text and timestamp are read from the row, so SentToUser
    ''' stays Nothing and TeamChatID stays 0.
    ''' </summary>
    Public Sub New(inDataRow As DataRow)
        SentFromUser = New EmployeeItem
        SentFromUser.EmployeeID = Utilities.CheckDbNull(inDataRow("SentFromUserID"), String.Empty).ToString
        SentFromUser.Name = Utilities.CheckDbNull(inDataRow("SentFromUserName"), String.Empty).ToString

        MessageText = Utilities.CheckDbNull(inDataRow("MessageText"), String.Empty).ToString

        ' Unlike the other columns, this one has no DBNull check, so the row must carry a
        ' timestamp.
        DateTimeStamp = CDate(inDataRow("DateTimeStamp"))

    End Sub

    Public Function CreateChatMessage() As String
        ' Placeholders: {0} sender name, {1} message text, {2} sender color as hex, {3} timestamp.
        Dim ChatMessage As String = "<br/><font face='Calibri' color='#{2}'><b>{0}: </b></font><font face='Calibri'  color='#000000'>{1} </font></br> <font face='Calibri' size=2 color='#aaaaaa'><i>({3})</i></font><br/>"

        Dim ChatColor As String = "cc4d65"

        ' Outbound messages show the sender in blue, and all others in the default red.
        If IsOutbound Then
            ChatColor = "5684d4"
        End If

        ' Every inserted value except the fixed color is HTML-encoded. SentFromUser must be set
        ' first, which the parameterless constructor does not do.
        ChatMessage = String.Format(ChatMessage, System.Net.WebUtility.HtmlEncode(SentFromUser.Name), System.Net.WebUtility.HtmlEncode(MessageText), ChatColor, System.Net.WebUtility.HtmlEncode(DateTimeStamp.ToString))

        Return ChatMessage
    End Function

    Public ReadOnly Property IsSystemMessage As Boolean
        Get
            ' Upper-casing makes the match case-insensitive, and the marker can appear anywhere,
            ' so "fyi * system message *" counts.
            Return MessageText.ToUpper.Contains("* SYSTEM MESSAGE *")
        End Get
    End Property
End Class
