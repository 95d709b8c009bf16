Partial Class WorksheetInteractionWinFormsDialog

    ' UI 控件
    Private lblTitle As Label
    Private lblTargetSheet As Label
    Private cmbTargetSheet As ComboBox
    Private btnSetTarget As RoundedButton
    Private lblStatus As Label
    Private lblTargetCell As Label
    Private dgvLog As DataGridView
    Private btnClear As RoundedButton
    Private lblHint As Label
    Private txtStringConnector As TextBox
    Private chkMoveTargetCellDown As CheckBox
    Private lblWriteCount As Label

    ' ★ 模式控件
    Private rbModeCell As RadioButton            ' 单元格交互
    Private rbModeSelection As RadioButton       ' 选区交互
    Private rbModeMulti As RadioButton           ' 多列交互
    Private _btnOpenMapping As Button
    Private _lblMappingSummary As Label

    Private _lblLog As Label

End Class
