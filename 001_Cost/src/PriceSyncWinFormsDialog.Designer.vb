Partial Class PriceSyncWinFormsDialog
    Inherits Form

    Private ReadOnly sheetSelectorToolTip As ToolTip
    Private ReadOnly cboSourceSheet As ComboBox
    Private ReadOnly cboTargetSheet As ComboBox
    Private ReadOnly nudSourceStart As NumericUpDown
    Private ReadOnly nudTargetStart As NumericUpDown
    Private ReadOnly matchMappingEditor As ColumnMappingEditor
    Private ReadOnly writeMappingEditor As ColumnMappingEditor
    Private ReadOnly chkPreserveFormula As CheckBox
    Private ReadOnly chkSkipBlank As CheckBox
    Private ReadOnly chkIgnoreSpace As CheckBox
    Private ReadOnly chkFullHalfWidth As CheckBox
    Private ReadOnly gridPreview As DataGridView
    Private ReadOnly cboPreviewMatchColumn As ComboBox
    Private ReadOnly lblStatus As Label

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso sheetSelectorToolTip IsNot Nothing Then
            sheetSelectorToolTip.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
