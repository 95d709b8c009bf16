Imports System.Windows.Forms

Partial Friend Class BillTemplatePickerDialog
    Inherits Form

    Private ReadOnly _tree As TreeView
    Private ReadOnly _grid As DataGridView
    Private ReadOnly _search As TextBox
    Private ReadOnly _split As SplitContainer
End Class
