' Stand-in for Excel's main window (see HostForm.vb): the fixed parts of the window.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class HostForm
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        Me.toolStrip = New System.Windows.Forms.ToolStrip()
        Me.btnSave = New System.Windows.Forms.ToolStripButton()
        Me.cmbWorkbooks = New System.Windows.Forms.ToolStripComboBox()
        Me.ribbonTabs = New System.Windows.Forms.TabControl()
        Me.contentPanel = New System.Windows.Forms.Panel()
        Me.grid = New System.Windows.Forms.DataGridView()
        Me.sheetStrip = New System.Windows.Forms.ToolStrip()
        '
        'toolStrip
        '
        Me.toolStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnSave, Me.cmbWorkbooks})
        Me.toolStrip.Dock = System.Windows.Forms.DockStyle.Top
        Me.btnSave.Text = "保存"
        Me.btnSave.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmbWorkbooks.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbWorkbooks.Width = 260
        '
        'ribbonTabs
        '
        Me.ribbonTabs.Dock = System.Windows.Forms.DockStyle.Top
        Me.ribbonTabs.Height = 250
        '
        'grid
        '
        Me.grid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grid.VirtualMode = True
        Me.grid.AllowUserToAddRows = False
        Me.grid.AllowUserToDeleteRows = False
        Me.grid.AllowUserToResizeRows = False
        Me.grid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.grid.RowHeadersWidth = 56
        Me.grid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grid.BackgroundColor = System.Drawing.Color.White
        '
        'contentPanel
        '
        Me.contentPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.contentPanel.Controls.Add(Me.grid)
        '
        'sheetStrip
        '
        Me.sheetStrip.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.sheetStrip.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        '
        'HostForm
        '
        Me.ClientSize = New System.Drawing.Size(1360, 860)
        Me.Controls.Add(Me.contentPanel)
        Me.Controls.Add(Me.sheetStrip)
        Me.Controls.Add(Me.ribbonTabs)
        Me.Controls.Add(Me.toolStrip)
        Me.Font = New System.Drawing.Font("Microsoft YaHei UI", 9.0F)
        Me.Text = "Excel"
    End Sub

    Friend WithEvents toolStrip As System.Windows.Forms.ToolStrip
    Friend WithEvents btnSave As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmbWorkbooks As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents ribbonTabs As System.Windows.Forms.TabControl
    Friend WithEvents contentPanel As System.Windows.Forms.Panel
    Friend WithEvents grid As System.Windows.Forms.DataGridView
    Friend WithEvents sheetStrip As System.Windows.Forms.ToolStrip
End Class
