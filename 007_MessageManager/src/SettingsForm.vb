Imports EvdaTo

''' <summary>
''' Edits the shop settings (BOT.MessageManager.*) the helpers read and this computer's own
''' My.Settings. The messaging number is kept in three parts (sMsgNum1-3) with its activation key
''' (sKey); ShopManagement.GetMessageManagerNumber accepts the number only when the key matches.
''' </summary>
Public Class SettingsForm
    Public Enum SettingsGroup
        General
    End Enum

    ''' <summary>Shop settings shown per tab page: key and caption.</summary>
    Private ReadOnly _ShopSettings As New List(Of Tuple(Of TabPage, String, String))
    ''' <summary>The editor control of each shown shop setting, by key.</summary>
    Private ReadOnly _Editors As New Dictionary(Of String, Control)
    ''' <summary>The editor control of each shown My.Settings value, by name.</summary>
    Private ReadOnly _MyEditors As New Dictionary(Of String, Control)

    Public Sub New()
        InitializeComponent()
        AddShopSetting(GeneralTabPage, "sMsgNum1", "Messaging number, area code")
        AddShopSetting(GeneralTabPage, "sMsgNum2", "Messaging number, prefix")
        AddShopSetting(GeneralTabPage, "sMsgNum3", "Messaging number, line")
        AddShopSetting(GeneralTabPage, "sKey", "Activation key")
        AddShopSetting(GeneralTabPage, "General.AutoCheckComputer", "Computer that checks and sends")
        AddShopSetting(GeneralTabPage, "iNewMsgCheck", "Check for new texts every (seconds)")
        AddShopSetting(GeneralTabPage, "iMaxMsg", "Texts listed (at most 100)")
        AddShopSetting(AutomatedTabPage, "IsAutoAppointmentEnabled", "Send appointment reminders")
        AddShopSetting(AutomatedTabPage, "sSendAt", "Send reminders after")
        AddShopSetting(AutomatedTabPage, "iDaysAdvance", "Days before the appointment")
        AddShopSetting(AutomatedTabPage, "sAutoMessage", "Reminder text")
        AddShopSetting(AutomatedTabPage, "sConfirmedLabel", "Label of a confirmed appointment")
        AddShopSetting(AutomatedTabPage, "bIncludeUnit", "Include the unit number")
        AddShopSetting(AutomatedTabPage, "bIncludeLicense", "Include the license")
        AddShopSetting(AutomatedTabPage, "bIncludeApptTime", "Include the appointment time")
        AddShopSetting(AutomatedTabPage, "IsAutoRespondEnabled", "Answer texts after hours")
        AddShopSetting(AutomatedTabPage, "AutoRespondStartTime", "After hours from")
        AddShopSetting(AutomatedTabPage, "AutoRespondEndTime", "After hours until")
        AddShopSetting(AutomatedTabPage, "AutoRespondMessage", "After-hours answer")
        AddShopSetting(ReviewsTabPage, "IsReviewManagerEnabled", "Review manager on")
        AddShopSetting(ReviewsTabPage, "IsAutoReviewEnabled", "Send review requests")
        AddShopSetting(ReviewsTabPage, "GoogleUrl", "Google review page")
        AddShopSetting(ReviewsTabPage, "FacebookUrl", "Facebook review page")
        AddShopSetting(ReviewsTabPage, "ReviewRequestMessage", "Review request text")
        AddShopSetting(StatusTrackerTabPage, "IsStatusTrackerEnabled", "Status tracker on")
        AddShopSetting(StatusTrackerTabPage, "StatusTrackerMessage", "Status tracker text")
    End Sub

    Public Sub New(Group As SettingsGroup)
        Me.New()
        GroupTabControl.SelectedIndex = Group
    End Sub

    Private Sub AddShopSetting(Page As TabPage, Key As String, Caption As String)
        _ShopSettings.Add(Tuple.Create(Page, "BOT.MessageManager." & Key, Caption))
    End Sub

    Private Sub SettingsForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim Settings = ShopManagement.Instance.Settings
        For Each Entry In _ShopSettings
            _Editors(Entry.Item2) = AddEditor(Entry.Item1, Entry.Item3, Settings.Setting(Entry.Item2))
        Next
        _MyEditors("Theme") = AddEditor(GeneralTabPage, "Theme (0 silver, 1 black)", My.Settings.Theme)
        _MyEditors("UserID") = AddEditor(TeamChatTabPage, "My employee ID", My.Settings.UserID)
        _MyEditors("UserLocationID") = AddEditor(TeamChatTabPage, "My location ID", My.Settings.UserLocationID)
        _MyEditors("ShowTeamChatNotifications") = AddEditor(TeamChatTabPage, "Show team messages", My.Settings.ShowTeamChatNotifications)
        _MyEditors("ShowTeamChatSystemMessages") = AddEditor(TeamChatTabPage, "Show system messages", My.Settings.ShowTeamChatSystemMessages)
        _MyEditors("IsMessageSoundEnabled") = AddEditor(TeamChatTabPage, "Play a sound", My.Settings.IsMessageSoundEnabled)
    End Sub

    ''' <summary>
    ''' Adds a caption and an editor below the page's last one: a CheckBox for a Boolean, a time
    ''' TextBox for a date, a TextBox for anything else.
    ''' </summary>
    Private Function AddEditor(Page As TabPage, Caption As String, Value As Object) As Control
        Dim Top As Integer = (Page.Controls.Count \ 2) * 26 + 6
        Page.Controls.Add(New Label With {.Text = Caption, .Location = New Point(6, Top + 3), .Size = New Size(250, 20)})
        Dim Editor As Control
        If TypeOf Value Is Boolean Then
            Editor = New CheckBox With {.Checked = CBool(Value)}
        ElseIf TypeOf Value Is Date Then
            Editor = New TextBox With {.Text = CDate(Value).ToShortTimeString}
        Else
            Editor = New TextBox With {.Text = CStr(Value)}
        End If
        Editor.Location = New Point(260, Top)
        Editor.Size = New Size(270, 20)
        Page.Controls.Add(Editor)
        Return Editor
    End Function

    ''' <summary>
    ''' Reads an editor back in the type of the value it was filled from.
    ''' </summary>
    Private Shared Function EditorValue(Editor As Control, OldValue As Object) As Object
        If TypeOf Editor Is CheckBox Then Return DirectCast(Editor, CheckBox).Checked
        If TypeOf OldValue Is Date Then Return CDate(CDate(OldValue).ToShortDateString & " " & Editor.Text)
        If TypeOf OldValue Is Integer Then Return CInt(Editor.Text)
        Return Editor.Text
    End Function

    Private Sub SaveButton_Click(sender As Object, e As EventArgs) Handles SaveButton.Click
        Dim Settings = ShopManagement.Instance.Settings
        Try
            For Each Editor In _Editors
                Settings.Setting(Editor.Key) = EditorValue(Editor.Value, Settings.Setting(Editor.Key))
            Next
            For Each Editor In _MyEditors
                My.Settings(Editor.Key) = EditorValue(Editor.Value, My.Settings(Editor.Key))
            Next
        Catch ex As InvalidCastException
            Dialogs.ShowMessageBox("Please check the values: " & ex.Message)
            Exit Sub
        End Try
        Settings.Save()
        My.Settings.Save()
        Close()
    End Sub
End Class
