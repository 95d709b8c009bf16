Imports System.Windows.Forms

Partial Class UnitPriceConsistencyCheckWinFormsDialog
    Inherits Form

    Private lblRangeDisplay As Label
    Private clbKeyColumns As CheckedListBox
    Private cmbPriceColumn As ComboBox
    Private chkCompareAsText As CheckBox
    Private chkSkipHeaderRow As CheckBox
    Private numDecimals As NumericUpDown
    Private btnDetect As Button
    Private dataGridView As DataGridView
    Private _contextMenu As ContextMenuStrip

    Private _splitContainer As SplitContainer

    Private _grpKeyColumns As GroupBox
    Private _grpSettings As GroupBox

End Class
