''' <summary>
''' Polls for the newest team chat message every three seconds, pops a notification for messages
''' meant for this user, and opens or restores the chat window on demand. The recurring worker's
''' DoWork stores the newest message in MostRecentChatMessage, and WorkComplete reads it.
''' WorkComplete compares the message ID with LastTeamChatID in user settings, so each message is
''' acted on once. No polling happens until StartTeamChatMonitor has run.
''' </summary>
Public Class TeamChatHelper
    Private _RealTimeWorker As EvdaTo.RecurringBackgroundWorker

    Private MostRecentChatMessage As EvdaTo.TeamChatItem = Nothing

    Public Sub StartTeamChatMonitor()
        If EvdaTo.ShopManagement.Instance.IsFeatureAvailable.MessageManagerTeamChat = False Then Exit Sub

        _RealTimeWorker = New EvdaTo.RecurringBackgroundWorker

        AddHandler _RealTimeWorker.DoWork, AddressOf GetNewestTeamChat
        AddHandler _RealTimeWorker.WorkComplete, AddressOf ProcessNewestTeamChat

        _RealTimeWorker.StartRecurring(3000) 'check every 3 seconds
    End Sub


    Private Sub GetNewestTeamChat()
        MostRecentChatMessage = EvdaTo.ShopManagement.Instance.GetTeamChatMostRecent()
    End Sub

    Private Sub ProcessNewestTeamChat()
        If MostRecentChatMessage Is Nothing = True Then Exit Sub
        ' A newest ID below the saved one lowers the saved ID: with 50 saved and 42 newest, 42 is
        ' saved, the check below then exits, and a later 43 is shown.
        If MostRecentChatMessage.TeamChatID < My.Settings.LastTeamChatID Then
            My.Settings.LastTeamChatID = MostRecentChatMessage.TeamChatID
            My.Settings.Save()
        End If

        If MostRecentChatMessage.TeamChatID > My.Settings.LastTeamChatID = False Then Exit Sub

        ' Saved before deciding whether to show, so a filtered-out message is never reconsidered;
        ' only one message is read per poll, so an older one arriving in the same three seconds
        ' gets no popup.
        My.Settings.LastTeamChatID = MostRecentChatMessage.TeamChatID
        My.Settings.Save()

        Dim ShowMessage As Boolean = False
        ' Direct messages show only for the addressed user and ignore the notification settings;
        ' broadcast messages obey those settings and skip the user's own posts.
        If Not MostRecentChatMessage.SentToUser Is Nothing Then
            If MostRecentChatMessage.SentToUser.Equals(New EvdaTo.EmployeeItem(My.Settings.UserID, My.Settings.UserLocationID)) = True Then
                ShowMessage = True
            End If
        Else
            If My.Settings.ShowTeamChatNotifications = False Then Exit Sub
            If My.Settings.ShowTeamChatSystemMessages = False AndAlso MostRecentChatMessage.IsSystemMessage = True Then Exit Sub
            If Not MostRecentChatMessage.SentFromUser Is Nothing Then
                If MostRecentChatMessage.SentFromUser.Equals(New EvdaTo.EmployeeItem(My.Settings.UserID, My.Settings.UserLocationID)) = False Then
                    ShowMessage = True
                End If
            End If
        End If

        If ShowMessage = True Then
            If My.Settings.IsMessageSoundEnabled = True Then
                ' Sound failures are ignored so the popup still shows.
                Try
                    My.Computer.Audio.Play(New IO.MemoryStream(My.Resources.notify2), AudioPlayMode.Background)
                Catch ex As Exception
                End Try
            End If
            'FLASH IMAGE IN TASKBAR
            If (From x As TeamChatNewForm In Application.OpenForms.OfType(Of TeamChatNewForm)).Any Then
                If TeamChatNewForm.WindowState <> FormWindowState.Minimized Then EvdaTo.Win32Helper.FlashWindow(TeamChatNewForm.Handle, True, True, 5)
            End If
            TeamChatNotifyForm.NewMessageList.Add(MostRecentChatMessage)
            TeamChatNotifyForm.Show()
            TeamChatNotifyForm.BringToFront()
        End If
    End Sub

    Public Sub ShowChatWindow()
        ' An open notification popup takes priority; otherwise an existing chat window is brought
        ' forward and restored, or a new one is opened and loaded.
        If (From x As TeamChatNotifyForm In Application.OpenForms.OfType(Of TeamChatNotifyForm)).Any Then
            TeamChatNotifyForm.LoadChatWindow()
        ElseIf (From x As TeamChatNewForm In Application.OpenForms.OfType(Of TeamChatNewForm)).Any Then
            TeamChatNewForm.BringToFront()
            If TeamChatNewForm.WindowState = FormWindowState.Minimized Then TeamChatNewForm.WindowState = FormWindowState.Normal
        Else
            TeamChatNewForm.Show()
            TeamChatNewForm.LoadTeamChat()
        End If
    End Sub
End Class
