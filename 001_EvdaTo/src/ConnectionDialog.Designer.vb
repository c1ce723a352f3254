<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConnectionDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ManagementLabel = New System.Windows.Forms.Label()
        Me.ManagementComboBox = New System.Windows.Forms.ComboBox()
        Me.OdbcLabel = New System.Windows.Forms.Label()
        Me.OdbcComboBox = New System.Windows.Forms.ComboBox()
        Me.OkButton = New System.Windows.Forms.Button()
        Me.CancelDialogButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'ManagementLabel
        '
        Me.ManagementLabel.Name = "ManagementLabel"
        Me.ManagementLabel.AutoSize = True
        Me.ManagementLabel.Location = New System.Drawing.Point(12, 15)
        Me.ManagementLabel.Text = "Shop management system:"
        '
        'ManagementComboBox
        '
        Me.ManagementComboBox.Name = "ManagementComboBox"
        Me.ManagementComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ManagementComboBox.Location = New System.Drawing.Point(12, 33)
        Me.ManagementComboBox.Size = New System.Drawing.Size(310, 21)
        '
        'OdbcLabel
        '
        Me.OdbcLabel.Name = "OdbcLabel"
        Me.OdbcLabel.AutoSize = True
        Me.OdbcLabel.Location = New System.Drawing.Point(12, 65)
        Me.OdbcLabel.Text = "ODBC connection:"
        '
        'OdbcComboBox
        '
        Me.OdbcComboBox.Name = "OdbcComboBox"
        Me.OdbcComboBox.Location = New System.Drawing.Point(12, 83)
        Me.OdbcComboBox.Size = New System.Drawing.Size(310, 21)
        '
        'OkButton
        '
        Me.OkButton.Name = "OkButton"
        Me.OkButton.Location = New System.Drawing.Point(166, 120)
        Me.OkButton.Size = New System.Drawing.Size(75, 23)
        Me.OkButton.Text = "OK"
        '
        'CancelDialogButton
        '
        Me.CancelDialogButton.Name = "CancelDialogButton"
        Me.CancelDialogButton.Location = New System.Drawing.Point(247, 120)
        Me.CancelDialogButton.Size = New System.Drawing.Size(75, 23)
        Me.CancelDialogButton.Text = "Cancel"
        Me.CancelDialogButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        '
        'ConnectionDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AcceptButton = Me.OkButton
        Me.CancelButton = Me.CancelDialogButton
        Me.ClientSize = New System.Drawing.Size(334, 155)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Database Connection"
        Me.Controls.Add(Me.ManagementLabel)
        Me.Controls.Add(Me.ManagementComboBox)
        Me.Controls.Add(Me.OdbcLabel)
        Me.Controls.Add(Me.OdbcComboBox)
        Me.Controls.Add(Me.OkButton)
        Me.Controls.Add(Me.CancelDialogButton)
        Me.Name = "ConnectionDialog"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ManagementLabel As System.Windows.Forms.Label
    Friend WithEvents ManagementComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents OdbcLabel As System.Windows.Forms.Label
    Friend WithEvents OdbcComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents CancelDialogButton As System.Windows.Forms.Button

End Class
