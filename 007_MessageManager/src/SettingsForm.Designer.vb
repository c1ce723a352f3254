<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class SettingsForm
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
        Me.GroupTabControl = New System.Windows.Forms.TabControl()
        Me.GeneralTabPage = New System.Windows.Forms.TabPage()
        Me.AutomatedTabPage = New System.Windows.Forms.TabPage()
        Me.ReviewsTabPage = New System.Windows.Forms.TabPage()
        Me.StatusTrackerTabPage = New System.Windows.Forms.TabPage()
        Me.TeamChatTabPage = New System.Windows.Forms.TabPage()
        Me.SaveButton = New DevComponents.DotNetBar.ButtonX()
        Me.GroupTabControl.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupTabControl
        '
        Me.GroupTabControl.Controls.Add(Me.GeneralTabPage)
        Me.GroupTabControl.Controls.Add(Me.AutomatedTabPage)
        Me.GroupTabControl.Controls.Add(Me.ReviewsTabPage)
        Me.GroupTabControl.Controls.Add(Me.StatusTrackerTabPage)
        Me.GroupTabControl.Controls.Add(Me.TeamChatTabPage)
        Me.GroupTabControl.Location = New System.Drawing.Point(8, 8)
        Me.GroupTabControl.Name = "GroupTabControl"
        Me.GroupTabControl.SelectedIndex = 0
        Me.GroupTabControl.Size = New System.Drawing.Size(560, 420)
        Me.GroupTabControl.TabIndex = 0
        Me.GeneralTabPage.AutoScroll = True
        Me.GeneralTabPage.Name = "GeneralTabPage"
        Me.GeneralTabPage.Text = "General"
        Me.AutomatedTabPage.AutoScroll = True
        Me.AutomatedTabPage.Name = "AutomatedTabPage"
        Me.AutomatedTabPage.Text = "Automated Messages"
        Me.ReviewsTabPage.AutoScroll = True
        Me.ReviewsTabPage.Name = "ReviewsTabPage"
        Me.ReviewsTabPage.Text = "Reviews"
        Me.StatusTrackerTabPage.AutoScroll = True
        Me.StatusTrackerTabPage.Name = "StatusTrackerTabPage"
        Me.StatusTrackerTabPage.Text = "Status Tracker"
        Me.TeamChatTabPage.AutoScroll = True
        Me.TeamChatTabPage.Name = "TeamChatTabPage"
        Me.TeamChatTabPage.Text = "Team Chat"
        '
        'SaveButton
        '
        Me.SaveButton.Location = New System.Drawing.Point(468, 434)
        Me.SaveButton.Name = "SaveButton"
        Me.SaveButton.Size = New System.Drawing.Size(100, 30)
        Me.SaveButton.TabIndex = 1
        Me.SaveButton.Text = "Save"
        '
        'SettingsForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(576, 472)
        Me.Controls.Add(Me.SaveButton)
        Me.Controls.Add(Me.GroupTabControl)
        Me.Name = "SettingsForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Settings"
        Me.GroupTabControl.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents GroupTabControl As System.Windows.Forms.TabControl
    Friend WithEvents GeneralTabPage As System.Windows.Forms.TabPage
    Friend WithEvents AutomatedTabPage As System.Windows.Forms.TabPage
    Friend WithEvents ReviewsTabPage As System.Windows.Forms.TabPage
    Friend WithEvents StatusTrackerTabPage As System.Windows.Forms.TabPage
    Friend WithEvents TeamChatTabPage As System.Windows.Forms.TabPage
    Friend WithEvents SaveButton As DevComponents.DotNetBar.ButtonX
End Class
