<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ErrorForm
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
        Me.MessageLabel = New System.Windows.Forms.Label()
        Me.ErrorTextBox = New System.Windows.Forms.TextBox()
        Me.CloseDialogButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'MessageLabel
        '
        Me.MessageLabel.Name = "MessageLabel"
        Me.MessageLabel.AutoSize = True
        Me.MessageLabel.Location = New System.Drawing.Point(12, 12)
        Me.MessageLabel.Text = "An unexpected error occurred:"
        '
        'ErrorTextBox
        '
        Me.ErrorTextBox.Name = "ErrorTextBox"
        Me.ErrorTextBox.Location = New System.Drawing.Point(12, 30)
        Me.ErrorTextBox.Size = New System.Drawing.Size(460, 220)
        Me.ErrorTextBox.Multiline = True
        Me.ErrorTextBox.ReadOnly = True
        Me.ErrorTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.ErrorTextBox.WordWrap = False
        '
        'CloseDialogButton
        '
        Me.CloseDialogButton.Name = "CloseDialogButton"
        Me.CloseDialogButton.Location = New System.Drawing.Point(397, 260)
        Me.CloseDialogButton.Size = New System.Drawing.Size(75, 23)
        Me.CloseDialogButton.Text = "Close"
        Me.CloseDialogButton.DialogResult = System.Windows.Forms.DialogResult.OK
        '
        'ErrorForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AcceptButton = Me.CloseDialogButton
        Me.CancelButton = Me.CloseDialogButton
        Me.ClientSize = New System.Drawing.Size(484, 295)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Error"
        Me.Controls.Add(Me.MessageLabel)
        Me.Controls.Add(Me.ErrorTextBox)
        Me.Controls.Add(Me.CloseDialogButton)
        Me.Name = "ErrorForm"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MessageLabel As System.Windows.Forms.Label
    Friend WithEvents ErrorTextBox As System.Windows.Forms.TextBox
    Friend WithEvents CloseDialogButton As System.Windows.Forms.Button

End Class
