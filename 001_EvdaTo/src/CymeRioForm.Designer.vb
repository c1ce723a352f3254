<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CymeRioForm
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
        Me.ContentWebBrowser = New System.Windows.Forms.WebBrowser()
        Me.ResultsTreeView = New System.Windows.Forms.TreeView()
        Me.SuspendLayout()
        '
        'ContentWebBrowser
        '
        Me.ContentWebBrowser.Name = "ContentWebBrowser"
        Me.ContentWebBrowser.Dock = System.Windows.Forms.DockStyle.Fill
        '
        'ResultsTreeView
        '
        Me.ResultsTreeView.Name = "ResultsTreeView"
        Me.ResultsTreeView.Dock = System.Windows.Forms.DockStyle.Left
        Me.ResultsTreeView.Size = New System.Drawing.Size(280, 700)
        '
        'CymeRioForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1000, 700)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "CymeRio Repair"
        Me.Controls.Add(Me.ContentWebBrowser)
        Me.Controls.Add(Me.ResultsTreeView)
        Me.Name = "CymeRioForm"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ContentWebBrowser As System.Windows.Forms.WebBrowser
    Friend WithEvents ResultsTreeView As System.Windows.Forms.TreeView

End Class
