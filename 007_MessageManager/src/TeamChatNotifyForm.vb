' Shows a topmost popup in the bottom-right corner of the primary screen's working area without
' taking focus, showing how many team chat items are pending. The caller fills NewMessageList
' before the form loads, and a timer keeps the count current while bobbing its label. A left click
' opens the chat form and a right click only closes the popup.
Imports EvdaTo

Public Class TeamChatNotifyForm

    Public Property NewMessageList As New List(Of TeamChatItem)
    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            ' Adding this extended style keeps the popup above other windows.
            Const WS_EX_TOPMOST As Integer = &H8
            Dim CurrentCreateParams As CreateParams = MyBase.CreateParams
            CurrentCreateParams.ExStyle = CurrentCreateParams.ExStyle Or WS_EX_TOPMOST
            Return CurrentCreateParams
        End Get
    End Property
    Private _StartingYPosition As Integer = 0
    Private _Direction As Integer = 1
    Private Sub Me_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim _X As Integer = Windows.Forms.Screen.PrimaryScreen.WorkingArea.Right - Me.Width
        Dim _Y As Integer = Windows.Forms.Screen.PrimaryScreen.WorkingArea.Bottom - Me.Height
        Me.Location = New Point(_X, _Y)
        MessageCountLabel.Text = NewMessageList.Count
        _StartingYPosition = MessageCountLabel.Location.Y
        RefreshTimer.Enabled = True
    End Sub

    Private Sub RefreshTimer_Tick(sender As Object, e As EventArgs) Handles RefreshTimer.Tick

        Dim _NewY As Integer = MessageCountLabel.Location.Y + _Direction

        ' Because the label still moves on the tick that flips direction, it swings two pixels
        ' each way: starting at 10 it goes 11, 12 (flip), 11, 10, 9, 8 (flip), 9.
        If _NewY > _StartingYPosition + 1 Or _NewY < _StartingYPosition - 1 Then
            _Direction = _Direction * -1
        End If
        MessageCountLabel.Location = New Point(MessageCountLabel.Location.X, _NewY)
        MessageCountLabel.Text = NewMessageList.Count

    End Sub

    Public Sub LoadChatWindow()
        ' Pending items are handed over only when no chat form is open yet, so an already-open
        ' form doesn't receive them.
        If Windows.Forms.Application.OpenForms.OfType(Of TeamChatNewForm).Any = False Then
            TeamChatNewForm.NewMessageList.AddRange(NewMessageList.ToArray)
        End If

        TeamChatNewForm.Show()

        If TeamChatNewForm.WindowState = FormWindowState.Minimized Then
            TeamChatNewForm.WindowState = FormWindowState.Normal
        End If
        TeamChatNewForm.BringToFront()
        TeamChatNewForm.LoadTeamChat()
        ' The popup's list is emptied only after the items have been handed over.
        NewMessageList.Clear()
        Me.Close()
    End Sub
    Private Sub ChatPictureBox_MouseDown(sender As Object, e As MouseEventArgs) Handles ShopPartnerPanel.MouseDown, ChatPictureBox.MouseDown, MessageCountLabel.MouseDown

        If e.Button = Windows.Forms.MouseButtons.Left Then

            LoadChatWindow()

        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            Me.Close()
        End If

    End Sub


End Class
