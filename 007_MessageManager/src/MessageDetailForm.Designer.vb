<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MessageDetailForm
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
        Me.ContactLabel = New System.Windows.Forms.Label()
        Me.PhoneComboBox = New System.Windows.Forms.ComboBox()
        Me.HistoryListBox = New System.Windows.Forms.ListBox()
        Me.TemplateComboBox = New System.Windows.Forms.ComboBox()
        Me.MessageTextBox = New System.Windows.Forms.TextBox()
        Me.SendButton = New DevComponents.DotNetBar.ButtonX()
        Me.SuspendLayout()
        '
        'ContactLabel
        '
        Me.ContactLabel.Location = New System.Drawing.Point(8, 8)
        Me.ContactLabel.Name = "ContactLabel"
        Me.ContactLabel.Size = New System.Drawing.Size(220, 21)
        Me.ContactLabel.TabIndex = 0
        '
        'PhoneComboBox
        '
        Me.PhoneComboBox.Location = New System.Drawing.Point(234, 8)
        Me.PhoneComboBox.Name = "PhoneComboBox"
        Me.PhoneComboBox.Size = New System.Drawing.Size(150, 21)
        Me.PhoneComboBox.TabIndex = 1
        '
        'HistoryListBox
        '
        Me.HistoryListBox.Location = New System.Drawing.Point(8, 36)
        Me.HistoryListBox.Name = "HistoryListBox"
        Me.HistoryListBox.Size = New System.Drawing.Size(376, 160)
        Me.HistoryListBox.TabIndex = 2
        '
        'TemplateComboBox
        '
        Me.TemplateComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.TemplateComboBox.Location = New System.Drawing.Point(8, 204)
        Me.TemplateComboBox.Name = "TemplateComboBox"
        Me.TemplateComboBox.Size = New System.Drawing.Size(376, 21)
        Me.TemplateComboBox.TabIndex = 3
        '
        'MessageTextBox
        '
        Me.MessageTextBox.Location = New System.Drawing.Point(8, 232)
        Me.MessageTextBox.Multiline = True
        Me.MessageTextBox.Name = "MessageTextBox"
        Me.MessageTextBox.Size = New System.Drawing.Size(376, 80)
        Me.MessageTextBox.TabIndex = 4
        '
        'SendButton
        '
        Me.SendButton.Location = New System.Drawing.Point(284, 318)
        Me.SendButton.Name = "SendButton"
        Me.SendButton.Size = New System.Drawing.Size(100, 30)
        Me.SendButton.TabIndex = 5
        Me.SendButton.Text = "Send"
        '
        'MessageDetailForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(392, 356)
        Me.Controls.Add(Me.SendButton)
        Me.Controls.Add(Me.MessageTextBox)
        Me.Controls.Add(Me.TemplateComboBox)
        Me.Controls.Add(Me.HistoryListBox)
        Me.Controls.Add(Me.PhoneComboBox)
        Me.Controls.Add(Me.ContactLabel)
        Me.Name = "MessageDetailForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Message"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ContactLabel As System.Windows.Forms.Label
    Friend WithEvents PhoneComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents HistoryListBox As System.Windows.Forms.ListBox
    Friend WithEvents TemplateComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents MessageTextBox As System.Windows.Forms.TextBox
    Friend WithEvents SendButton As DevComponents.DotNetBar.ButtonX
End Class
