<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DXFViewerControl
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
        Me.components = New System.ComponentModel.Container()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ZoomExtentsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CadControl1 = New LibCadGraphics.CadControl()
        Me.ZoomInToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ZoomOutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExportDXFToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ZoomExtentsToolStripMenuItem, Me.ZoomInToolStripMenuItem, Me.ZoomOutToolStripMenuItem, Me.ExportDXFToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(147, 92)
        '
        'ZoomExtentsToolStripMenuItem
        '
        Me.ZoomExtentsToolStripMenuItem.Name = "ZoomExtentsToolStripMenuItem"
        Me.ZoomExtentsToolStripMenuItem.Size = New System.Drawing.Size(146, 22)
        Me.ZoomExtentsToolStripMenuItem.Text = "Zoom Extents"
        '
        'CadControl1
        '
        Me.CadControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CadControl1.ContextMenuStrip = Me.ContextMenuStrip1
        Me.CadControl1.Location = New System.Drawing.Point(0, 0)
        Me.CadControl1.Margin = New System.Windows.Forms.Padding(0)
        Me.CadControl1.Name = "CadControl1"
        Me.CadControl1.SelectEnabled = False
        Me.CadControl1.Size = New System.Drawing.Size(1105, 598)
        Me.CadControl1.SnapEnabled = False
        Me.CadControl1.SnapLines = True
        Me.CadControl1.SnapPoints = True
        Me.CadControl1.TabIndex = 0
        '
        'ZoomInToolStripMenuItem
        '
        Me.ZoomInToolStripMenuItem.Name = "ZoomInToolStripMenuItem"
        Me.ZoomInToolStripMenuItem.Size = New System.Drawing.Size(146, 22)
        Me.ZoomInToolStripMenuItem.Text = "Zoom In"
        '
        'ZoomOutToolStripMenuItem
        '
        Me.ZoomOutToolStripMenuItem.Name = "ZoomOutToolStripMenuItem"
        Me.ZoomOutToolStripMenuItem.Size = New System.Drawing.Size(146, 22)
        Me.ZoomOutToolStripMenuItem.Text = "Zoom Out"
        '
        'ExportDXFToolStripMenuItem
        '
        Me.ExportDXFToolStripMenuItem.Name = "ExportDXFToolStripMenuItem"
        Me.ExportDXFToolStripMenuItem.Size = New System.Drawing.Size(146, 22)
        Me.ExportDXFToolStripMenuItem.Text = "Export DXF"
        '
        'DXFViewerControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.CadControl1)
        Me.Name = "DXFViewerControl"
        Me.Size = New System.Drawing.Size(1105, 598)
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents CadControl1 As LibCadGraphics.CadControl
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ZoomExtentsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ZoomInToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ZoomOutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExportDXFToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

End Class
