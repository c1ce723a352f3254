<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Me.bWorker = New System.ComponentModel.BackgroundWorker()
        Me.btnMessaging = New System.Windows.Forms.Button()
        Me.btnCallerID = New System.Windows.Forms.Button()
        Me.btnSupportTool = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'btnMessaging
        '
        Me.btnMessaging.Location = New System.Drawing.Point(12, 12)
        Me.btnMessaging.Name = "btnMessaging"
        Me.btnMessaging.Size = New System.Drawing.Size(200, 30)
        Me.btnMessaging.TabIndex = 0
        Me.btnMessaging.Text = "Message Manager"
        Me.btnMessaging.UseVisualStyleBackColor = True
        '
        'btnCallerID
        '
        Me.btnCallerID.Location = New System.Drawing.Point(12, 48)
        Me.btnCallerID.Name = "btnCallerID"
        Me.btnCallerID.Size = New System.Drawing.Size(200, 30)
        Me.btnCallerID.TabIndex = 1
        Me.btnCallerID.Text = "Caller ID"
        Me.btnCallerID.UseVisualStyleBackColor = True
        '
        'btnSupportTool
        '
        Me.btnSupportTool.Location = New System.Drawing.Point(12, 84)
        Me.btnSupportTool.Name = "btnSupportTool"
        Me.btnSupportTool.Size = New System.Drawing.Size(200, 30)
        Me.btnSupportTool.TabIndex = 2
        Me.btnSupportTool.Text = "Support Tool"
        Me.btnSupportTool.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(224, 126)
        Me.Controls.Add(Me.btnSupportTool)
        Me.Controls.Add(Me.btnCallerID)
        Me.Controls.Add(Me.btnMessaging)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Sample Software"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents bWorker As System.ComponentModel.BackgroundWorker
    Friend WithEvents btnMessaging As System.Windows.Forms.Button
    Friend WithEvents btnCallerID As System.Windows.Forms.Button
    Friend WithEvents btnSupportTool As System.Windows.Forms.Button

End Class
