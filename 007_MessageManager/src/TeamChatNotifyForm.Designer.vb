Imports System.ComponentModel
Imports DevComponents.DotNetBar

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TeamChatNotifyForm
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
        Me.components = New System.ComponentModel.Container()
        Me.ShopPartnerPanel = New DevComponents.DotNetBar.PanelEx()
        Me.MessageCountLabel = New DevComponents.DotNetBar.LabelX()
        Me.ChatPictureBox = New System.Windows.Forms.PictureBox()
        Me.RefreshTimer = New System.Windows.Forms.Timer(Me.components)
        Me.ShopPartnerPanel.SuspendLayout()
        CType(Me.ChatPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ShopPartnerPanel
        '
        Me.ShopPartnerPanel.CanvasColor = System.Drawing.SystemColors.Control
        Me.ShopPartnerPanel.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.ShopPartnerPanel.Controls.Add(Me.MessageCountLabel)
        Me.ShopPartnerPanel.Controls.Add(Me.ChatPictureBox)
        Me.ShopPartnerPanel.DisabledBackColor = System.Drawing.Color.Empty
        Me.ShopPartnerPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ShopPartnerPanel.Location = New System.Drawing.Point(0, 0)
        Me.ShopPartnerPanel.Name = "ShopPartnerPanel"
        Me.ShopPartnerPanel.Padding = New System.Windows.Forms.Padding(3)
        Me.ShopPartnerPanel.Size = New System.Drawing.Size(62, 45)
        Me.ShopPartnerPanel.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.ShopPartnerPanel.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.ShopPartnerPanel.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.ShopPartnerPanel.Style.BorderColor.Color = System.Drawing.Color.Silver
        Me.ShopPartnerPanel.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.ShopPartnerPanel.Style.GradientAngle = 90
        Me.ShopPartnerPanel.TabIndex = 115
        '
        'MessageCountLabel
        '
        Me.MessageCountLabel.BackColor = System.Drawing.Color.DeepSkyBlue
        Me.MessageCountLabel.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Rounded
        Me.MessageCountLabel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.MessageCountLabel.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MessageCountLabel.ForeColor = System.Drawing.Color.White
        Me.MessageCountLabel.Location = New System.Drawing.Point(34, 5)
        Me.MessageCountLabel.Name = "MessageCountLabel"
        Me.MessageCountLabel.Size = New System.Drawing.Size(21, 19)
        Me.MessageCountLabel.TabIndex = 2
        Me.MessageCountLabel.Text = "0"
        Me.MessageCountLabel.TextAlignment = System.Drawing.StringAlignment.Center
        '
        'ChatPictureBox
        '
        Me.ChatPictureBox.BackColor = System.Drawing.Color.Transparent
        Me.ChatPictureBox.Cursor = System.Windows.Forms.Cursors.Hand
        Me.ChatPictureBox.ForeColor = System.Drawing.Color.Black
        Me.ChatPictureBox.Image = My.Resources.Resources.chat
        Me.ChatPictureBox.Location = New System.Drawing.Point(8, 8)
        Me.ChatPictureBox.Name = "ChatPictureBox"
        Me.ChatPictureBox.Size = New System.Drawing.Size(32, 32)
        Me.ChatPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.ChatPictureBox.TabIndex = 1
        Me.ChatPictureBox.TabStop = False
        '
        'RefreshTimer
        '
        '
        'TeamChatNotifyForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(62, 45)
        Me.Controls.Add(Me.ShopPartnerPanel)
        Me.Font = New System.Drawing.Font("Segoe UI Light", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximumSize = New System.Drawing.Size(62, 45)
        Me.Name = "TeamChatNotifyForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "TeamChatNotifyForm"
        Me.ShopPartnerPanel.ResumeLayout(False)
        Me.ShopPartnerPanel.PerformLayout()
        CType(Me.ChatPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ShopPartnerPanel As PanelEx
    Friend WithEvents MessageCountLabel As LabelX
    Friend WithEvents ChatPictureBox As PictureBox
    Friend WithEvents RefreshTimer As Timer
End Class
