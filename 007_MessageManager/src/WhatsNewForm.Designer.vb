<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class WhatsNewForm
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
        Me.NotesLabel = New System.Windows.Forms.Label()
        Me.CloseButton = New DevComponents.DotNetBar.ButtonX()
        Me.SuspendLayout()
        '
        'NotesLabel
        '
        Me.NotesLabel.Location = New System.Drawing.Point(12, 12)
        Me.NotesLabel.Name = "NotesLabel"
        Me.NotesLabel.Size = New System.Drawing.Size(360, 90)
        Me.NotesLabel.TabIndex = 0
        '
        'CloseButton
        '
        Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.CloseButton.Location = New System.Drawing.Point(272, 110)
        Me.CloseButton.Name = "CloseButton"
        Me.CloseButton.Size = New System.Drawing.Size(100, 30)
        Me.CloseButton.TabIndex = 1
        Me.CloseButton.Text = "OK"
        '
        'WhatsNewForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(384, 150)
        Me.Controls.Add(Me.CloseButton)
        Me.Controls.Add(Me.NotesLabel)
        Me.Name = "WhatsNewForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "What's New"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents NotesLabel As System.Windows.Forms.Label
    Friend WithEvents CloseButton As DevComponents.DotNetBar.ButtonX
End Class
