<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UpdateForm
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
        Me.YesButton = New System.Windows.Forms.Button()
        Me.NoButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'MessageLabel
        '
        Me.MessageLabel.Name = "MessageLabel"
        Me.MessageLabel.Location = New System.Drawing.Point(12, 12)
        Me.MessageLabel.Size = New System.Drawing.Size(310, 50)
        '
        'YesButton
        '
        Me.YesButton.Name = "YesButton"
        Me.YesButton.Location = New System.Drawing.Point(166, 70)
        Me.YesButton.Size = New System.Drawing.Size(75, 23)
        Me.YesButton.Text = "Update"
        Me.YesButton.DialogResult = System.Windows.Forms.DialogResult.Yes
        '
        'NoButton
        '
        Me.NoButton.Name = "NoButton"
        Me.NoButton.Location = New System.Drawing.Point(247, 70)
        Me.NoButton.Size = New System.Drawing.Size(75, 23)
        Me.NoButton.Text = "Later"
        Me.NoButton.DialogResult = System.Windows.Forms.DialogResult.No
        '
        'UpdateForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AcceptButton = Me.YesButton
        Me.CancelButton = Me.NoButton
        Me.ClientSize = New System.Drawing.Size(334, 105)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Update"
        Me.Controls.Add(Me.MessageLabel)
        Me.Controls.Add(Me.YesButton)
        Me.Controls.Add(Me.NoButton)
        Me.Name = "UpdateForm"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MessageLabel As System.Windows.Forms.Label
    Friend WithEvents YesButton As System.Windows.Forms.Button
    Friend WithEvents NoButton As System.Windows.Forms.Button

End Class
