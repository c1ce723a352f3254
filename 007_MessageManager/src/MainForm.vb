Imports EvdaTo

''' <summary>
''' The main window. It runs the start-up steps of MessageManagerHelper, lists the latest texts,
''' polls for new texts and sends the automated ones on MessageTimer, runs the review and status
''' tracker jobs on ServicesTimer, watches the team chat, and opens the compose, settings, team
''' chat, review manager and request queue windows.
''' Command line: "/startup" (as JaltaLio starts it) starts minimized; "/send CustomerID Template"
''' sends the filled-in template to the customer's first SMS number and ends; "/compose CustomerID
''' Text" opens the message form for the customer with the text.
''' </summary>
Public Class MainForm
    Private _TeamChatHelper As New TeamChatHelper
    ''' <summary>Mono raises Shown again each time the form is shown; the start runs once.</summary>
    Private _IsStarted As Boolean = False

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        MessageManagerHelper.CheckCorruptedSettings()
        MessageManagerHelper.SetTheme()
    End Sub

    Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        If _IsStarted Then Exit Sub
        _IsStarted = True
        MessageManagerHelper.MessagingSetup()
        If RunCommandLine() Then
            Close()
            Return
        End If
        Globals.IsReviewLicensed = MessageManagerHelper.IsReviewLicensed()
        RefreshMessages()
        LoadingProgressBar.IsRunning = False
        Show()

        MessageManagerHelper.ShowWhatsNewForm(True)
        _TeamChatHelper.StartTeamChatMonitor()

        MessageTimer.Interval = Math.Max(CInt(ShopManagement.Instance.Settings.Setting("BOT.MessageManager.iNewMsgCheck")), 5) * 1000
        MessageTimer.Start()
        ServicesTimer.Interval = 60000
        ServicesTimer.Start()
        ServicesTimer_Tick(ServicesTimer, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Handles "/send" and "/compose"; returns True when the program should end afterwards.
    ''' </summary>
    Private Function RunCommandLine() As Boolean
        Dim Args As String() = Environment.GetCommandLineArgs
        If Args.Length < 4 Then Return False
        Dim Customer As CustomerItem = ShopManagement.Instance.GetCustomer(New CustomerItem(Args(2)))
        If Customer Is Nothing Then Return False
        Select Case Args(1).ToLower
            Case "/send"
                Customer.Phones = ShopManagement.Instance.GetCustomerPhones(Customer)
                MessageManagerHelper.SendTextMessageFromCommandLine(Customer, Args(3))
                Return True
            Case "/compose"
                MessageManagerHelper.ComposeMessageFromCommandLine(Customer, Args(3))
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Lists the latest texts, at most iMaxMsg of them (MessagingSetup caps it at 100).
    ''' </summary>
    Private Sub RefreshMessages()
        MessagesListBox.Items.Clear()
        Dim Messages = ShopManagement.Instance.GetTextMessages(CInt(ShopManagement.Instance.Settings.Setting("BOT.MessageManager.iMaxMsg")))
        If Messages Is Nothing Then Exit Sub
        For Each Message In Messages
            MessagesListBox.Items.Add(New MessageListEntry(Message))
        Next
    End Sub

    Private Sub MessageTimer_Tick(sender As Object, e As EventArgs) Handles MessageTimer.Tick
        MessageTimer.Stop()
        MessageManagerHelper.GetNewMessages()
        MessageManagerHelper.SendAutomatedMessages()
        RefreshMessages()
        MessageTimer.Start()
    End Sub

    Private Sub ServicesTimer_Tick(sender As Object, e As EventArgs) Handles ServicesTimer.Tick
        ServicesTimer.Stop()
        MessageManagerReviewHelper.Instance.DownloadReviews(False)
        MessageManagerReviewHelper.Instance.PopulateQueue()
        StatusTrackerHelper.UploadStatusTracker()
        StatusTrackerHelper.SendStatusTrackerLinks()
        ServicesTimer.Start()
    End Sub

    Private Sub MessagesListBox_DoubleClick(sender As Object, e As EventArgs) Handles MessagesListBox.DoubleClick
        Dim Entry As MessageListEntry = MessagesListBox.SelectedItem
        If Entry IsNot Nothing Then MessageManagerHelper.ComposeMessageFromPhone(Entry.Message.Phone)
    End Sub

    Private Sub NewMessage_Click(sender As Object, e As EventArgs) Handles NewMessageButton.Click, NewMessageMenuItem.Click
        MessageManagerHelper.ComposeMessageNew()
    End Sub

    Private Sub WorkOrderMenuItem_Click(sender As Object, e As EventArgs) Handles WorkOrderMenuItem.Click
        MessageManagerHelper.ComposeMessageFromWorkInProgressSelection()
    End Sub

    Private Sub WorkOrderOnScreenMenuItem_Click(sender As Object, e As EventArgs) Handles WorkOrderOnScreenMenuItem.Click
        MessageManagerHelper.ComposeMessageFromWorkOrderOnScreen()
    End Sub

    Private Sub SettingsMenuItem_Click(sender As Object, e As EventArgs) Handles SettingsMenuItem.Click
        MessageManagerHelper.ShowSettingsForm()
        MessageManagerHelper.SetTheme()
        PhoneNumberLabelItem.Text = New PhoneNumberItem(ShopManagement.Instance.GetMessageManagerNumber).ToString
    End Sub

    Private Sub WhatsNewMenuItem_Click(sender As Object, e As EventArgs) Handles WhatsNewMenuItem.Click
        MessageManagerHelper.ShowWhatsNewForm(False)
    End Sub

    Private Sub ExitMenuItem_Click(sender As Object, e As EventArgs) Handles ExitMenuItem.Click
        Close()
    End Sub

    Private Sub TeamChatButton_Click(sender As Object, e As EventArgs) Handles TeamChatButton.Click
        _TeamChatHelper.ShowChatWindow()
    End Sub

    ''' <summary>
    ''' Without the Review Pro licence this shows the upgrade window (which checks the licence
    ''' again); with it, the review wizard and a forced review download.
    ''' </summary>
    Private Sub ReviewManagerButton_Click(sender As Object, e As EventArgs) Handles ReviewManagerButton.Click
        If Globals.IsReviewLicensed = False Then
            MessageManagerHelper.ShowReviewManagerUpgradeForm()
        Else
            ReviewWizardForm.ShowDialog()
            MessageManagerReviewHelper.Instance.DownloadReviews(True)
        End If
    End Sub

    ''' <summary>
    ''' Lists the queued review requests; the one picked opens in the message form with its text.
    ''' </summary>
    Private Sub RequestQueueButton_Click(sender As Object, e As EventArgs) Handles RequestQueueButton.Click
        If Globals.IsReviewLicensed = False Then
            MessageManagerHelper.ShowReviewManagerUpgradeForm()
            Exit Sub
        End If
        Dim QueueItems = ShopManagement.Instance.GetTextMessageQueueItems()
        Dim Entries As New List(Of KeyValuePair(Of String, String))
        For i As Integer = 0 To QueueItems.Count - 1
            Entries.Add(New KeyValuePair(Of String, String)(i.ToString, QueueItems(i).ContactName & ": " & QueueItems(i).Message))
        Next
        Dim Picked = Dialogs.ShowListSelectDialog("Review Request Queue", Entries)
        If String.IsNullOrEmpty(Picked.Key) Then Exit Sub
        Dim Item = QueueItems(CInt(Picked.Key))
        Dim Form = MessageManagerHelper.ComposeMessageFromCustomerVehicle(ShopManagement.Instance.GetCustomer(Item.Customer), Nothing)
        Form.MessageTextBox.Text = Item.Message
    End Sub

    ''' <summary>
    ''' One line of the message list.
    ''' </summary>
    Private Class MessageListEntry
        Public ReadOnly Message As TextMessageItem
        Public Sub New(Message As TextMessageItem)
            Me.Message = Message
        End Sub
        Public Overrides Function ToString() As String
            Return String.Format("{0:g}  {1}  {2}: {3}", Message.TimeSent, If(Message.Direction = TextMessageItem.MessageDirection.Inbound, "<", ">"),
                                 If(Message.ContactName <> String.Empty, Message.ContactName, New PhoneNumberItem(Message.Phone).ToString), Message.Message)
        End Function
    End Class
End Class
