<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ReviewManagerUpgradeForm
    Inherits DevComponents.DotNetBar.OfficeForm

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ReviewManagerUpgradeForm))
        Me.MainPanel = New DevComponents.DotNetBar.PanelEx()
        Me.MainWebBrowser = New System.Windows.Forms.WebBrowser()
        Me.BuyNowButton = New DevComponents.DotNetBar.ButtonX()
        Me.CallBackButton = New DevComponents.DotNetBar.ButtonX()
        Me.CancelButton = New DevComponents.DotNetBar.ButtonX()
        Me.MainPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'MainPanel
        '
        Me.MainPanel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MainPanel.CanvasColor = System.Drawing.SystemColors.Control
        Me.MainPanel.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.MainPanel.Controls.Add(Me.MainWebBrowser)
        Me.MainPanel.DisabledBackColor = System.Drawing.Color.Empty
        Me.MainPanel.Location = New System.Drawing.Point(3, 15)
        Me.MainPanel.Margin = New System.Windows.Forms.Padding(3, 5, 3, 5)
        Me.MainPanel.Name = "MainPanel"
        Me.MainPanel.Padding = New System.Windows.Forms.Padding(1)
        Me.MainPanel.Size = New System.Drawing.Size(1022, 553)
        Me.MainPanel.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.MainPanel.Style.BackColor1.Color = System.Drawing.Color.White
        Me.MainPanel.Style.BackColor2.Color = System.Drawing.Color.White
        Me.MainPanel.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.MainPanel.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.MainPanel.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.MainPanel.Style.GradientAngle = 90
        Me.MainPanel.TabIndex = 0
        '
        'MainWebBrowser
        '
        Me.MainWebBrowser.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MainWebBrowser.Location = New System.Drawing.Point(1, 1)
        Me.MainWebBrowser.MinimumSize = New System.Drawing.Size(20, 20)
        Me.MainWebBrowser.Name = "MainWebBrowser"
        Me.MainWebBrowser.ScriptErrorsSuppressed = True
        Me.MainWebBrowser.Size = New System.Drawing.Size(1020, 551)
        Me.MainWebBrowser.TabIndex = 0
        '
        'BuyNowButton
        '
        Me.BuyNowButton.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.BuyNowButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BuyNowButton.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.BuyNowButton.Image = My.Resources.Resources.star
        Me.BuyNowButton.Location = New System.Drawing.Point(707, 578)
        Me.BuyNowButton.Margin = New System.Windows.Forms.Padding(3, 5, 3, 5)
        Me.BuyNowButton.Name = "BuyNowButton"
        Me.BuyNowButton.Size = New System.Drawing.Size(318, 50)
        Me.BuyNowButton.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.BuyNowButton.TabIndex = 8
        Me.BuyNowButton.Text = "BUY NOW"
        '
        'CallBackButton
        '
        Me.CallBackButton.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.CallBackButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CallBackButton.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.CallBackButton.Image = My.Resources.Resources.phone
        Me.CallBackButton.Location = New System.Drawing.Point(393, 578)
        Me.CallBackButton.Margin = New System.Windows.Forms.Padding(3, 5, 3, 5)
        Me.CallBackButton.Name = "CallBackButton"
        Me.CallBackButton.Size = New System.Drawing.Size(308, 50)
        Me.CallBackButton.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.CallBackButton.TabIndex = 9
        Me.CallBackButton.Text = "REQUEST CALL BACK"
        '
        'CancelButton
        '
        Me.CancelButton.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CancelButton.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.CancelButton.Image = My.Resources.Resources.close
        Me.CancelButton.Location = New System.Drawing.Point(4, 578)
        Me.CancelButton.Margin = New System.Windows.Forms.Padding(3, 5, 3, 5)
        Me.CancelButton.Name = "CancelButton"
        Me.CancelButton.Size = New System.Drawing.Size(308, 50)
        Me.CancelButton.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.CancelButton.TabIndex = 13
        Me.CancelButton.Text = "CANCEL"
        Me.CancelButton.Visible = False
        '
        'ReviewManagerUpgradeForm
        '
        Me.BottomLeftCornerSize = 0
        Me.BottomRightCornerSize = 0
        Me.TopLeftCornerSize = 0
        Me.TopRightCornerSize = 0
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 21.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1029, 633)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.CallBackButton)
        Me.Controls.Add(Me.BuyNowButton)
        Me.Controls.Add(Me.MainPanel)
        Me.DoubleBuffered = True
        Me.EnableGlass = False
        Me.Font = New System.Drawing.Font("Segoe UI Light", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(3, 5, 3, 5)
        Me.Name = "ReviewManagerUpgradeForm"
        Me.Padding = New System.Windows.Forms.Padding(0, 10, 0, 0)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Review Manager"
        Me.MainPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MainPanel As DevComponents.DotNetBar.PanelEx
    Friend WithEvents BuyNowButton As DevComponents.DotNetBar.ButtonX
    Friend WithEvents CallBackButton As DevComponents.DotNetBar.ButtonX
    Friend WithEvents MainWebBrowser As WebBrowser
    Friend WithEvents CancelButton As DevComponents.DotNetBar.ButtonX
End Class
