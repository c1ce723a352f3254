<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.MenuButton = New DevComponents.DotNetBar.ApplicationButton()
        Me.MainMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.NewMessageMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WorkOrderMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WorkOrderOnScreenMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SettingsMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WhatsNewMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PhoneNumberLabelItem = New DevComponents.DotNetBar.LabelX()
        Me.LoadingProgressBar = New DevComponents.DotNetBar.Controls.CircularProgress()
        Me.NewMessageButton = New DevComponents.DotNetBar.ButtonX()
        Me.TeamChatButton = New DevComponents.DotNetBar.ButtonX()
        Me.ReviewManagerButton = New DevComponents.DotNetBar.ButtonX()
        Me.RequestQueueButton = New DevComponents.DotNetBar.ButtonX()
        Me.MessagesListBox = New System.Windows.Forms.ListBox()
        Me.MessageTimer = New System.Windows.Forms.Timer(Me.components)
        Me.ServicesTimer = New System.Windows.Forms.Timer(Me.components)
        Me.MainMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuButton
        '
        Me.MenuButton.ContextMenuStrip = Me.MainMenu
        Me.MenuButton.Location = New System.Drawing.Point(8, 8)
        Me.MenuButton.Name = "MenuButton"
        Me.MenuButton.Size = New System.Drawing.Size(75, 30)
        Me.MenuButton.TabIndex = 0
        Me.MenuButton.Text = "Menu"
        '
        'MainMenu
        '
        Me.MainMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NewMessageMenuItem, Me.WorkOrderMenuItem, Me.WorkOrderOnScreenMenuItem, Me.SettingsMenuItem, Me.WhatsNewMenuItem, Me.ExitMenuItem})
        Me.MainMenu.Name = "MainMenu"
        Me.NewMessageMenuItem.Text = "New Message"
        Me.WorkOrderMenuItem.Text = "Message From Work Order"
        Me.WorkOrderOnScreenMenuItem.Text = "Message From Work Order On Screen"
        Me.SettingsMenuItem.Text = "Settings"
        Me.WhatsNewMenuItem.Text = "What's New"
        Me.ExitMenuItem.Text = "Exit"
        '
        'PhoneNumberLabelItem
        '
        Me.PhoneNumberLabelItem.Location = New System.Drawing.Point(90, 8)
        Me.PhoneNumberLabelItem.Name = "PhoneNumberLabelItem"
        Me.PhoneNumberLabelItem.Size = New System.Drawing.Size(180, 30)
        Me.PhoneNumberLabelItem.TabIndex = 1
        '
        'LoadingProgressBar
        '
        Me.LoadingProgressBar.Location = New System.Drawing.Point(280, 14)
        Me.LoadingProgressBar.Name = "LoadingProgressBar"
        Me.LoadingProgressBar.Size = New System.Drawing.Size(100, 18)
        Me.LoadingProgressBar.TabIndex = 2
        '
        'NewMessageButton
        '
        Me.NewMessageButton.Location = New System.Drawing.Point(8, 46)
        Me.NewMessageButton.Name = "NewMessageButton"
        Me.NewMessageButton.Size = New System.Drawing.Size(110, 32)
        Me.NewMessageButton.TabIndex = 3
        Me.NewMessageButton.Text = "New Message"
        '
        'TeamChatButton
        '
        Me.TeamChatButton.Location = New System.Drawing.Point(124, 46)
        Me.TeamChatButton.Name = "TeamChatButton"
        Me.TeamChatButton.Size = New System.Drawing.Size(110, 32)
        Me.TeamChatButton.TabIndex = 4
        Me.TeamChatButton.Text = "Team Chat"
        '
        'ReviewManagerButton
        '
        Me.ReviewManagerButton.Location = New System.Drawing.Point(240, 46)
        Me.ReviewManagerButton.Name = "ReviewManagerButton"
        Me.ReviewManagerButton.Size = New System.Drawing.Size(120, 32)
        Me.ReviewManagerButton.TabIndex = 5
        Me.ReviewManagerButton.Text = "Review Manager"
        '
        'RequestQueueButton
        '
        Me.RequestQueueButton.Location = New System.Drawing.Point(366, 46)
        Me.RequestQueueButton.Name = "RequestQueueButton"
        Me.RequestQueueButton.Size = New System.Drawing.Size(120, 32)
        Me.RequestQueueButton.TabIndex = 6
        Me.RequestQueueButton.Text = "Request Queue"
        '
        'MessagesListBox
        '
        Me.MessagesListBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MessagesListBox.Location = New System.Drawing.Point(8, 86)
        Me.MessagesListBox.Name = "MessagesListBox"
        Me.MessagesListBox.Size = New System.Drawing.Size(478, 290)
        Me.MessagesListBox.TabIndex = 7
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(494, 384)
        Me.Controls.Add(Me.MessagesListBox)
        Me.Controls.Add(Me.RequestQueueButton)
        Me.Controls.Add(Me.ReviewManagerButton)
        Me.Controls.Add(Me.TeamChatButton)
        Me.Controls.Add(Me.NewMessageButton)
        Me.Controls.Add(Me.LoadingProgressBar)
        Me.Controls.Add(Me.PhoneNumberLabelItem)
        Me.Controls.Add(Me.MenuButton)
        Me.Name = "MainForm"
        Me.Text = "Message Manager"
        Me.MainMenu.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents MenuButton As DevComponents.DotNetBar.ApplicationButton
    Friend WithEvents MainMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents NewMessageMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WorkOrderMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WorkOrderOnScreenMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SettingsMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WhatsNewMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PhoneNumberLabelItem As DevComponents.DotNetBar.LabelX
    Friend WithEvents LoadingProgressBar As DevComponents.DotNetBar.Controls.CircularProgress
    Friend WithEvents NewMessageButton As DevComponents.DotNetBar.ButtonX
    Friend WithEvents TeamChatButton As DevComponents.DotNetBar.ButtonX
    Friend WithEvents ReviewManagerButton As DevComponents.DotNetBar.ButtonX
    Friend WithEvents RequestQueueButton As DevComponents.DotNetBar.ButtonX
    Friend WithEvents MessagesListBox As System.Windows.Forms.ListBox
    Friend WithEvents MessageTimer As System.Windows.Forms.Timer
    Friend WithEvents ServicesTimer As System.Windows.Forms.Timer
End Class
