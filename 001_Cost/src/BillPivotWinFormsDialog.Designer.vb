Partial Class BillPivotWinFormsDialog
    Inherits Form

    Private lblRangeDisplay As Label
    Private lblPivotColumns As Label
    Private clbPivotColumns As CheckedListBox
    Private lblStartRow As Label
    Private nudStartRow As NumericUpDown
    Private lblQuantityColumn As Label
    Private clbQuantityColumns As CheckedListBox
    Private dgvQuantityColumns As DataGridView
    Private btnAddQuantityColumn As Button
    Private btnRemoveQuantityColumn As Button
    Private lblCategoryColumn As Label
    Private cboCategoryColumn As ComboBox
    Private lblAreaColumn As Label
    Private cboAreaColumn As ComboBox
    Private cboSectionColumn As ComboBox
    Private lblSectionColumn As Label
    Private btnOK As Button

End Class
