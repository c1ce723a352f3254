<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BaseListItemControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.ItemPictureBox = New System.Windows.Forms.PictureBox()
        Me.TitleLabel = New System.Windows.Forms.Label()
        Me.DateLabel = New System.Windows.Forms.Label()
        Me.DescriptionLabel = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'ItemPictureBox
        '
        Me.ItemPictureBox.Name = "ItemPictureBox"
        Me.ItemPictureBox.Location = New System.Drawing.Point(3, 3)
        Me.ItemPictureBox.Size = New System.Drawing.Size(48, 48)
        Me.ItemPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        '
        'TitleLabel
        '
        Me.TitleLabel.Name = "TitleLabel"
        Me.TitleLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.TitleLabel.Location = New System.Drawing.Point(57, 3)
        Me.TitleLabel.Size = New System.Drawing.Size(240, 16)
        Me.TitleLabel.AutoEllipsis = True
        '
        'DateLabel
        '
        Me.DateLabel.Name = "DateLabel"
        Me.DateLabel.Location = New System.Drawing.Point(297, 3)
        Me.DateLabel.Size = New System.Drawing.Size(100, 16)
        Me.DateLabel.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'DescriptionLabel
        '
        Me.DescriptionLabel.Name = "DescriptionLabel"
        Me.DescriptionLabel.Location = New System.Drawing.Point(57, 21)
        Me.DescriptionLabel.Size = New System.Drawing.Size(340, 32)
        '
        'BaseListItemControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Size = New System.Drawing.Size(400, 56)
        Me.Controls.Add(Me.ItemPictureBox)
        Me.Controls.Add(Me.TitleLabel)
        Me.Controls.Add(Me.DateLabel)
        Me.Controls.Add(Me.DescriptionLabel)
        Me.Name = "BaseListItemControl"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ItemPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents TitleLabel As System.Windows.Forms.Label
    Friend WithEvents DateLabel As System.Windows.Forms.Label
    Friend WithEvents DescriptionLabel As System.Windows.Forms.Label

End Class
