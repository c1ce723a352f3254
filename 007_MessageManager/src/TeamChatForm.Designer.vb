<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TeamChatForm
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
        Me.ChatBrowser = New System.Windows.Forms.WebBrowser()
        Me.SendPanel = New System.Windows.Forms.Panel()
        Me.MessageTextBox = New System.Windows.Forms.TextBox()
        Me.SendButton = New DevComponents.DotNetBar.ButtonX()
        Me.SendPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'ChatBrowser
        '
        Me.ChatBrowser.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ChatBrowser.Name = "ChatBrowser"
        Me.ChatBrowser.ScriptErrorsSuppressed = True
        Me.ChatBrowser.TabIndex = 0
        '
        'SendPanel
        '
        Me.SendPanel.Controls.Add(Me.MessageTextBox)
        Me.SendPanel.Controls.Add(Me.SendButton)
        Me.SendPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.SendPanel.Name = "SendPanel"
        Me.SendPanel.Size = New System.Drawing.Size(360, 34)
        Me.SendPanel.TabIndex = 1
        '
        'MessageTextBox
        '
        Me.MessageTextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MessageTextBox.Name = "MessageTextBox"
        Me.MessageTextBox.TabIndex = 0
        '
        'SendButton
        '
        Me.SendButton.Dock = System.Windows.Forms.DockStyle.Right
        Me.SendButton.Name = "SendButton"
        Me.SendButton.Size = New System.Drawing.Size(70, 34)
        Me.SendButton.TabIndex = 1
        Me.SendButton.Text = "Send"
        '
        'TeamChatForm
        '
        Me.AcceptButton = Me.SendButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(360, 420)
        Me.Controls.Add(Me.ChatBrowser)
        Me.Controls.Add(Me.SendPanel)
        Me.Name = "TeamChatForm"
        Me.Text = "Chat"
        Me.SendPanel.ResumeLayout(False)
        Me.SendPanel.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ChatBrowser As System.Windows.Forms.WebBrowser
    Friend WithEvents SendPanel As System.Windows.Forms.Panel
    Friend WithEvents MessageTextBox As System.Windows.Forms.TextBox
    Friend WithEvents SendButton As DevComponents.DotNetBar.ButtonX
End Class
