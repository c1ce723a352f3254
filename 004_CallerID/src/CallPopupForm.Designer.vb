<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CallPopupForm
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
        Me.MainPanel = New DevComponents.DotNetBar.PanelEx()
        Me.CustomerPictureBox = New System.Windows.Forms.PictureBox()
        Me.IconPictureBox = New System.Windows.Forms.PictureBox()
        Me.FooterLabel = New DevComponents.DotNetBar.LabelX()
        Me.HeaderLabel = New DevComponents.DotNetBar.LabelX()
        Me.ExitButton = New System.Windows.Forms.PictureBox()
        Me.LoadTimer = New System.Windows.Forms.Timer(Me.components)
        Me.UnloadTimer = New System.Windows.Forms.Timer(Me.components)
        Me.WaitTimer = New System.Windows.Forms.Timer(Me.components)
        Me.MainPanel.SuspendLayout()
        CType(Me.CustomerPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.IconPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ExitButton, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MainPanel
        '
        Me.MainPanel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MainPanel.CanvasColor = System.Drawing.SystemColors.Control
        Me.MainPanel.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.MainPanel.Controls.Add(Me.CustomerPictureBox)
        Me.MainPanel.Controls.Add(Me.IconPictureBox)
        Me.MainPanel.Controls.Add(Me.FooterLabel)
        Me.MainPanel.Controls.Add(Me.HeaderLabel)
        Me.MainPanel.Controls.Add(Me.ExitButton)
        Me.MainPanel.DisabledBackColor = System.Drawing.Color.Empty
        Me.MainPanel.Location = New System.Drawing.Point(0, 0)
        Me.MainPanel.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MainPanel.Name = "MainPanel"
        Me.MainPanel.Size = New System.Drawing.Size(442, 77)
        Me.MainPanel.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.MainPanel.Style.BackColor1.Color = System.Drawing.Color.FromArgb(CType(CType(254, Byte), Integer), CType(CType(254, Byte), Integer), CType(CType(254, Byte), Integer))
        Me.MainPanel.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.MainPanel.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.MainPanel.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.MainPanel.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.MainPanel.Style.GradientAngle = 90
        Me.MainPanel.TabIndex = 4
        '
        'CustomerPictureBox
        '
        Me.CustomerPictureBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CustomerPictureBox.Image = My.Resources.customer_yes
        Me.CustomerPictureBox.Location = New System.Drawing.Point(417, 35)
        Me.CustomerPictureBox.Name = "CustomerPictureBox"
        Me.CustomerPictureBox.Size = New System.Drawing.Size(16, 16)
        Me.CustomerPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.CustomerPictureBox.TabIndex = 9
        Me.CustomerPictureBox.TabStop = False
        '
        'IconPictureBox
        '
        Me.IconPictureBox.Image = My.Resources.phone_in
        Me.IconPictureBox.Location = New System.Drawing.Point(8, 17)
        Me.IconPictureBox.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.IconPictureBox.Name = "IconPictureBox"
        Me.IconPictureBox.Size = New System.Drawing.Size(42, 42)
        Me.IconPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.IconPictureBox.TabIndex = 8
        Me.IconPictureBox.TabStop = False
        '
        'FooterLabel
        '
        Me.FooterLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FooterLabel.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.FooterLabel.Font = New System.Drawing.Font("Segoe UI Light", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FooterLabel.Location = New System.Drawing.Point(51, 43)
        Me.FooterLabel.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.FooterLabel.Name = "FooterLabel"
        Me.FooterLabel.Size = New System.Drawing.Size(352, 26)
        Me.FooterLabel.TabIndex = 5
        Me.FooterLabel.Text = "DETAILS"
        Me.FooterLabel.TextAlignment = System.Drawing.StringAlignment.Center
        '
        'HeaderLabel
        '
        Me.HeaderLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.HeaderLabel.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.HeaderLabel.Font = New System.Drawing.Font("Segoe UI Light", 16.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.HeaderLabel.Location = New System.Drawing.Point(51, 5)
        Me.HeaderLabel.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.HeaderLabel.Name = "HeaderLabel"
        Me.HeaderLabel.Size = New System.Drawing.Size(352, 39)
        Me.HeaderLabel.TabIndex = 4
        Me.HeaderLabel.Text = "HEADER"
        Me.HeaderLabel.TextAlignment = System.Drawing.StringAlignment.Center
        '
        'ExitButton
        '
        Me.ExitButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ExitButton.BackColor = System.Drawing.Color.Transparent
        Me.ExitButton.Image = My.Resources.x
        Me.ExitButton.Location = New System.Drawing.Point(411, 5)
        Me.ExitButton.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.ExitButton.Name = "ExitButton"
        Me.ExitButton.Size = New System.Drawing.Size(25, 25)
        Me.ExitButton.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.ExitButton.TabIndex = 3
        Me.ExitButton.TabStop = False
        '
        'LoadTimer
        '
        Me.LoadTimer.Interval = 50
        '
        'UnloadTimer
        '
        Me.UnloadTimer.Interval = 50
        '
        'WaitTimer
        '
        Me.WaitTimer.Interval = 5000
        '
        'CallPopupForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(442, 77)
        Me.Controls.Add(Me.MainPanel)
        Me.Font = New System.Drawing.Font("Segoe UI Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "CallPopupForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "CallPopupForm"
        Me.MainPanel.ResumeLayout(False)
        Me.MainPanel.PerformLayout()
        CType(Me.CustomerPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.IconPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ExitButton, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents MainPanel As DevComponents.DotNetBar.PanelEx
    Friend WithEvents FooterLabel As DevComponents.DotNetBar.LabelX
    Friend WithEvents HeaderLabel As DevComponents.DotNetBar.LabelX
    Friend WithEvents ExitButton As PictureBox
    Friend WithEvents LoadTimer As Timer
    Friend WithEvents UnloadTimer As Timer
    Friend WithEvents WaitTimer As Timer
    Friend WithEvents IconPictureBox As PictureBox
    Friend WithEvents CustomerPictureBox As PictureBox
End Class
