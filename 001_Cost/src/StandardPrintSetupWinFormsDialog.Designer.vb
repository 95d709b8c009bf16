Partial Class StandardPrintSetupWinFormsDialog
    Inherits Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso _resizeColumnTimer IsNot Nothing Then
            RemoveHandler _resizeColumnTimer.Tick, AddressOf OnResizeColumnTimerTick
            _resizeColumnTimer.Stop()
            _resizeColumnTimer.Dispose()
            _resizeColumnTimer = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private _lblInfo As Label
    Private _txtRows As TextBox
    Private _chkPageNumber As CheckBox
    Private _chkInvokeBeautifyColumnWidth As CheckBox
    Private _btnLoadActive As Button
    Private _btnClearRows As Button
    Private _list As ListView
    Private _titleRowsEditBox As TextBox
    Private _lblStatus As Label
    Private _btnOk As Button
    Private _btnCancel As Button
    Private _cmbOrientation As ComboBox
    Private _cmbBeautifyMargin As ComboBox
    Private _chkInvokeBeautifyRowHeight As CheckBox
    Private _nudRowHeightDelta As NumericUpDown
    Private _nudRowHeightStartRow As NumericUpDown

End Class
