Partial Class CadQuantityExtractWinFormsDialog
    Inherits System.Windows.Forms.Form

    ' ===== 提取类型 =====
    Private rbLength As RadioButton
    Private rbArea As RadioButton
    Private rbCount As RadioButton
    Private rbText As RadioButton
    Private rbTable As RadioButton
    Private rbLengthSelect As RadioButton
    Private rbLengthDraw As RadioButton
    Private pnlLengthMode As Panel
    Private rbAreaSelect As RadioButton
    Private rbAreaDraw As RadioButton
    Private pnlAreaMode As Panel
    Private chkConvertToMeter As CheckBox  ' 默认勾选：mm→m / mm²→m²

    ' ===== 操作 =====
    Private btnSelectInCAD As Button
    Private btnTraceBack As Button
    Private btnExportTrace As Button
    Private grdTraceItems As DataGridView

    ' ===== 状态 =====
    Private statusStrip As StatusStrip
    Private lblStatus As ToolStripStatusLabel
    Private lblPreview As Label  ' 提取结果预览

    ' ===== 已选明细（自动分析） =====
    Private txtDetails As TextBox

    ' ===== 缩放设置 =====
    Private txtDrawDist As TextBox    ' 图上距离（不含单位）
    Private txtRealDist As TextBox    ' 现实距离（不含单位）
    Private lblScaleResult As Label  ' 实时预览缩放因子

    ' ===== 分组面板 =====
    Private secType As Panel    ' 提取类型组
    Private secUnit As Panel    ' 单位设置组
    Private secRules As Panel   ' 提取规则组
End Class
