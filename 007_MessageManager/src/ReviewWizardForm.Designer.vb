<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ReviewWizardForm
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
        Me.GoogleLabel = New System.Windows.Forms.Label()
        Me.GoogleUrlTextBox = New System.Windows.Forms.TextBox()
        Me.FacebookLabel = New System.Windows.Forms.Label()
        Me.FacebookUrlTextBox = New System.Windows.Forms.TextBox()
        Me.FinishButton = New DevComponents.DotNetBar.ButtonX()
        Me.SuspendLayout()
        '
        'GoogleLabel
        '
        Me.GoogleLabel.Location = New System.Drawing.Point(12, 12)
        Me.GoogleLabel.Name = "GoogleLabel"
        Me.GoogleLabel.Size = New System.Drawing.Size(360, 18)
        Me.GoogleLabel.Text = "Your Google review page:"
        '
        'GoogleUrlTextBox
        '
        Me.GoogleUrlTextBox.Location = New System.Drawing.Point(12, 32)
        Me.GoogleUrlTextBox.Name = "GoogleUrlTextBox"
        Me.GoogleUrlTextBox.Size = New System.Drawing.Size(360, 20)
        Me.GoogleUrlTextBox.TabIndex = 0
        '
        'FacebookLabel
        '
        Me.FacebookLabel.Location = New System.Drawing.Point(12, 60)
        Me.FacebookLabel.Name = "FacebookLabel"
        Me.FacebookLabel.Size = New System.Drawing.Size(360, 18)
        Me.FacebookLabel.Text = "Your Facebook review page:"
        '
        'FacebookUrlTextBox
        '
        Me.FacebookUrlTextBox.Location = New System.Drawing.Point(12, 80)
        Me.FacebookUrlTextBox.Name = "FacebookUrlTextBox"
        Me.FacebookUrlTextBox.Size = New System.Drawing.Size(360, 20)
        Me.FacebookUrlTextBox.TabIndex = 1
        '
        'FinishButton
        '
        Me.FinishButton.Location = New System.Drawing.Point(272, 110)
        Me.FinishButton.Name = "FinishButton"
        Me.FinishButton.Size = New System.Drawing.Size(100, 30)
        Me.FinishButton.TabIndex = 2
        Me.FinishButton.Text = "Finish"
        '
        'ReviewWizardForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(384, 150)
        Me.Controls.Add(Me.FinishButton)
        Me.Controls.Add(Me.FacebookUrlTextBox)
        Me.Controls.Add(Me.FacebookLabel)
        Me.Controls.Add(Me.GoogleUrlTextBox)
        Me.Controls.Add(Me.GoogleLabel)
        Me.Name = "ReviewWizardForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Review Manager Setup"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents GoogleLabel As System.Windows.Forms.Label
    Friend WithEvents GoogleUrlTextBox As System.Windows.Forms.TextBox
    Friend WithEvents FacebookLabel As System.Windows.Forms.Label
    Friend WithEvents FacebookUrlTextBox As System.Windows.Forms.TextBox
    Friend WithEvents FinishButton As DevComponents.DotNetBar.ButtonX
End Class
