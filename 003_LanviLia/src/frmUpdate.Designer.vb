<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUpdate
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
        Me.bWorkerInstaller = New System.ComponentModel.BackgroundWorker()
        Me.panAsk = New System.Windows.Forms.Panel()
        Me.lblAsk = New System.Windows.Forms.Label()
        Me.btnYes = New System.Windows.Forms.Button()
        Me.btnNo = New System.Windows.Forms.Button()
        Me.panInstall = New System.Windows.Forms.Panel()
        Me.lblInstall = New System.Windows.Forms.Label()
        Me.pbInstall = New System.Windows.Forms.ProgressBar()
        Me.panAsk.SuspendLayout()
        Me.panInstall.SuspendLayout()
        Me.SuspendLayout()
        '
        'panAsk
        '
        Me.panAsk.Controls.Add(Me.btnNo)
        Me.panAsk.Controls.Add(Me.btnYes)
        Me.panAsk.Controls.Add(Me.lblAsk)
        Me.panAsk.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panAsk.Location = New System.Drawing.Point(0, 0)
        Me.panAsk.Name = "panAsk"
        Me.panAsk.Size = New System.Drawing.Size(320, 110)
        Me.panAsk.TabIndex = 0
        '
        'lblAsk
        '
        Me.lblAsk.Location = New System.Drawing.Point(12, 12)
        Me.lblAsk.Name = "lblAsk"
        Me.lblAsk.Size = New System.Drawing.Size(296, 48)
        Me.lblAsk.TabIndex = 0
        Me.lblAsk.Text = "An update is available. Do you want to install it now?"
        '
        'btnYes
        '
        Me.btnYes.Location = New System.Drawing.Point(152, 70)
        Me.btnYes.Name = "btnYes"
        Me.btnYes.Size = New System.Drawing.Size(75, 26)
        Me.btnYes.TabIndex = 1
        Me.btnYes.Text = "Yes"
        Me.btnYes.UseVisualStyleBackColor = True
        '
        'btnNo
        '
        Me.btnNo.Location = New System.Drawing.Point(233, 70)
        Me.btnNo.Name = "btnNo"
        Me.btnNo.Size = New System.Drawing.Size(75, 26)
        Me.btnNo.TabIndex = 2
        Me.btnNo.Text = "No"
        Me.btnNo.UseVisualStyleBackColor = True
        '
        'panInstall
        '
        Me.panInstall.Controls.Add(Me.pbInstall)
        Me.panInstall.Controls.Add(Me.lblInstall)
        Me.panInstall.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panInstall.Location = New System.Drawing.Point(0, 0)
        Me.panInstall.Name = "panInstall"
        Me.panInstall.Size = New System.Drawing.Size(320, 110)
        Me.panInstall.TabIndex = 1
        '
        'lblInstall
        '
        Me.lblInstall.Location = New System.Drawing.Point(12, 12)
        Me.lblInstall.Name = "lblInstall"
        Me.lblInstall.Size = New System.Drawing.Size(296, 36)
        Me.lblInstall.TabIndex = 0
        Me.lblInstall.Text = "Downloading and installing the update..."
        '
        'pbInstall
        '
        Me.pbInstall.Location = New System.Drawing.Point(12, 60)
        Me.pbInstall.Name = "pbInstall"
        Me.pbInstall.Size = New System.Drawing.Size(296, 20)
        Me.pbInstall.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.pbInstall.TabIndex = 1
        '
        'frmUpdate
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(320, 110)
        Me.ControlBox = False
        Me.Controls.Add(Me.panAsk)
        Me.Controls.Add(Me.panInstall)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmUpdate"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Update available"
        Me.TopMost = True
        Me.panAsk.ResumeLayout(False)
        Me.panInstall.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents bWorkerInstaller As System.ComponentModel.BackgroundWorker
    Friend WithEvents panAsk As System.Windows.Forms.Panel
    Friend WithEvents lblAsk As System.Windows.Forms.Label
    Friend WithEvents btnYes As System.Windows.Forms.Button
    Friend WithEvents btnNo As System.Windows.Forms.Button
    Friend WithEvents panInstall As System.Windows.Forms.Panel
    Friend WithEvents lblInstall As System.Windows.Forms.Label
    Friend WithEvents pbInstall As System.Windows.Forms.ProgressBar

End Class
