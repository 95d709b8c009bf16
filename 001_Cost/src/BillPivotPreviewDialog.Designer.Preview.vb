' Declares the controls of the hierarchy preview dialog. They are the editable grid, the confirm
' and back buttons, and the label and drop-down for choosing the section display column. It also
' holds the three context-menu items; the other part of the class creates and wires all of them.
Partial Public Class BillPivotPreviewDialog
    Inherits Global.System.Windows.Forms.Form

    Private _grid As Global.System.Windows.Forms.DataGridView
    Private _btnConfirm As Global.System.Windows.Forms.Button
    Private _btnCancel As Global.System.Windows.Forms.Button
    Private _lblHierarchyDisplayTarget As Global.System.Windows.Forms.Label
    Private _cboHierarchyDisplayTarget As Global.System.Windows.Forms.ComboBox
    Private _mnuRenameColumn As Global.System.Windows.Forms.ToolStripMenuItem
    Private _mnuInsertRow As Global.System.Windows.Forms.ToolStripMenuItem
    Private _mnuDeleteRow As Global.System.Windows.Forms.ToolStripMenuItem

End Class
