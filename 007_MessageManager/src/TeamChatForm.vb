Imports EvdaTo

''' <summary>
''' A chat with one employee (or with the whole team when ChattingWithUser is Nothing), as this
''' computer's user (My.Settings.UserID and UserLocationID). MessageManagerHelper.ShowChatWindow
''' keeps one per chat partner.
''' </summary>
Public Class TeamChatForm
    Private ReadOnly _ChattingWithUser As EmployeeItem

    Public Sub New(ChattingWithUser As EmployeeItem)
        InitializeComponent()
        _ChattingWithUser = ChattingWithUser
    End Sub

    Public ReadOnly Property ChattingWithUser As EmployeeItem
        Get
            Return _ChattingWithUser
        End Get
    End Property

    Protected ReadOnly Property CurrentUser As EmployeeItem
        Get
            Return New EmployeeItem(My.Settings.UserID, My.Settings.UserLocationID)
        End Get
    End Property

    ''' <summary>
    ''' Gives the window the program's current theme.
    ''' </summary>
    Public Sub RenderForm()
        MessageManagerHelper.SetTheme(My.Settings.Theme)
    End Sub

    ''' <summary>
    ''' Shows the conversation as the shop database returns it (HTML, one entry per message).
    ''' </summary>
    Public Sub LoadChatMessages()
        ChatBrowser.DocumentText = "<html><body>" & ShopManagement.Instance.GetTeamChat(CurrentUser, ChattingWithUser) & "</body></html>"
    End Sub

    Private Sub SendButton_Click(sender As Object, e As EventArgs) Handles SendButton.Click
        If MessageTextBox.Text.Trim = String.Empty Then Exit Sub
        ShopManagement.Instance.InsertTeamChat(New TeamChatItem(CurrentUser, ChattingWithUser, MessageTextBox.Text.Trim))
        MessageTextBox.Clear()
        LoadChatMessages()
    End Sub
End Class
