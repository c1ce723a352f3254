<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MessageNewForm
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
        Me.PhoneTextBox = New System.Windows.Forms.TextBox()
        Me.PhoneButton = New DevComponents.DotNetBar.ButtonX()
        Me.CustomerButton = New DevComponents.DotNetBar.ButtonX()
        Me.WorkOrderButton = New DevComponents.DotNetBar.ButtonX()
        Me.AppointmentButton = New DevComponents.DotNetBar.ButtonX()
        Me.SuspendLayout()
        '
        'PhoneTextBox
        '
        Me.PhoneTextBox.Location = New System.Drawing.Point(8, 12)
        Me.PhoneTextBox.Name = "PhoneTextBox"
        Me.PhoneTextBox.Size = New System.Drawing.Size(150, 20)
        Me.PhoneTextBox.TabIndex = 0
        '
        'PhoneButton
        '
        Me.PhoneButton.Location = New System.Drawing.Point(164, 8)
        Me.PhoneButton.Name = "PhoneButton"
        Me.PhoneButton.Size = New System.Drawing.Size(120, 28)
        Me.PhoneButton.TabIndex = 1
        Me.PhoneButton.Text = "To This Number"
        '
        'CustomerButton
        '
        Me.CustomerButton.Location = New System.Drawing.Point(8, 44)
        Me.CustomerButton.Name = "CustomerButton"
        Me.CustomerButton.Size = New System.Drawing.Size(276, 28)
        Me.CustomerButton.TabIndex = 2
        Me.CustomerButton.Text = "To A Customer..."
        '
        'WorkOrderButton
        '
        Me.WorkOrderButton.Location = New System.Drawing.Point(8, 78)
        Me.WorkOrderButton.Name = "WorkOrderButton"
        Me.WorkOrderButton.Size = New System.Drawing.Size(276, 28)
        Me.WorkOrderButton.TabIndex = 3
        Me.WorkOrderButton.Text = "About A Work Order..."
        '
        'AppointmentButton
        '
        Me.AppointmentButton.Location = New System.Drawing.Point(8, 112)
        Me.AppointmentButton.Name = "AppointmentButton"
        Me.AppointmentButton.Size = New System.Drawing.Size(276, 28)
        Me.AppointmentButton.TabIndex = 4
        Me.AppointmentButton.Text = "About An Appointment..."
        '
        'MessageNewForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(292, 148)
        Me.Controls.Add(Me.AppointmentButton)
        Me.Controls.Add(Me.WorkOrderButton)
        Me.Controls.Add(Me.CustomerButton)
        Me.Controls.Add(Me.PhoneButton)
        Me.Controls.Add(Me.PhoneTextBox)
        Me.Name = "MessageNewForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "New Message"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents PhoneTextBox As System.Windows.Forms.TextBox
    Friend WithEvents PhoneButton As DevComponents.DotNetBar.ButtonX
    Friend WithEvents CustomerButton As DevComponents.DotNetBar.ButtonX
    Friend WithEvents WorkOrderButton As DevComponents.DotNetBar.ButtonX
    Friend WithEvents AppointmentButton As DevComponents.DotNetBar.ButtonX
End Class
