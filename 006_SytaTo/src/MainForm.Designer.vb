<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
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
        Me.AddTabButton = New System.Windows.Forms.Button()
        Me.MainTabControl = New System.Windows.Forms.TabControl()
        Me.TablesListBox = New System.Windows.Forms.ListBox()
        Me.ConnectionButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'AddTabButton
        '
        Me.AddTabButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.AddTabButton.Location = New System.Drawing.Point(998, 15)
        Me.AddTabButton.Name = "AddTabButton"
        Me.AddTabButton.Size = New System.Drawing.Size(168, 25)
        Me.AddTabButton.TabIndex = 13
        Me.AddTabButton.Text = "Add Tab"
        Me.AddTabButton.UseVisualStyleBackColor = True
        '
        'MainTabControl
        '
        Me.MainTabControl.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MainTabControl.Location = New System.Drawing.Point(279, 45)
        Me.MainTabControl.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MainTabControl.Name = "MainTabControl"
        Me.MainTabControl.SelectedIndex = 0
        Me.MainTabControl.Size = New System.Drawing.Size(887, 515)
        Me.MainTabControl.TabIndex = 12
        '
        'TablesListBox
        '
        Me.TablesListBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.TablesListBox.FormattingEnabled = True
        Me.TablesListBox.ItemHeight = 15
        Me.TablesListBox.Location = New System.Drawing.Point(16, 45)
        Me.TablesListBox.Name = "TablesListBox"
        Me.TablesListBox.Size = New System.Drawing.Size(257, 514)
        Me.TablesListBox.TabIndex = 14
        '
        'ConnectionButton
        '
        Me.ConnectionButton.Location = New System.Drawing.Point(12, 15)
        Me.ConnectionButton.Name = "ConnectionButton"
        Me.ConnectionButton.Size = New System.Drawing.Size(261, 25)
        Me.ConnectionButton.TabIndex = 15
        Me.ConnectionButton.Text = "Connection"
        Me.ConnectionButton.UseVisualStyleBackColor = True
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1182, 575)
        Me.Controls.Add(Me.ConnectionButton)
        Me.Controls.Add(Me.TablesListBox)
        Me.Controls.Add(Me.AddTabButton)
        Me.Controls.Add(Me.MainTabControl)
        Me.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "MainForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Support Tool v3"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents AddTabButton As System.Windows.Forms.Button
    Friend WithEvents MainTabControl As System.Windows.Forms.TabControl
    Friend WithEvents TablesListBox As System.Windows.Forms.ListBox
    Friend WithEvents ConnectionButton As System.Windows.Forms.Button
End Class
