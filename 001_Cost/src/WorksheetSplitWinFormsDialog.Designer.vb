Imports System.Windows.Forms

Partial Public Class WorksheetSplitWinFormsDialog
    Inherits Form

    Private lblActiveSheet As Label
    Private tabModes As TabControl
    Private cmbSequenceColumn As ComboBox
    Private cmbProjectCodeColumn As ComboBox
    Private cmbItemNameColumn As ComboBox
    Private cmbFeatureColumn As ComboBox
    Private cmbUnitColumn As ComboBox
    Private dgvQuantityColumns As DataGridView
    Private numUnitNameRow As NumericUpDown
    Private numDataStartRow As NumericUpDown
    Private txtOutputFolder As TextBox
    Private radSingleWorkbook As RadioButton
    Private radMultipleWorkbooks As RadioButton
    Private lblOutputMode As Label
    Private pnlCostOutputModes As FlowLayoutPanel
    Private lblOrdinaryOutputMode As Label
    Private chkOpenOutput As CheckBox
    Private lblStatus As Label
    Private btnRun As Button
    Private cmbOrdinaryGroupColumn As ComboBox
    Private cmbOrdinarySequenceColumn As ComboBox
    Private cmbOrdinaryProjectCodeColumn As ComboBox
    Private cmbOrdinaryItemNameColumn As ComboBox
    Private cmbOrdinaryFeatureColumn As ComboBox
    Private cmbOrdinaryUnitColumn As ComboBox
    Private cmbOrdinaryQuantityColumn As ComboBox
    Private numOrdinaryDataStartRow As NumericUpDown
    Private dgvOrdinaryPreview As DataGridView
End Class
