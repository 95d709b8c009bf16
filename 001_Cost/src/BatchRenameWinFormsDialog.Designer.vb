Partial Class BatchRenameWinFormsDialog
    Inherits Form

    Private _lblInfo As Label
    Private _btnHongYe As Button
    Private _btnSiWeiEr As Button
    Private _txtDelimiter As TextBox
    Private _btnCustom As Button
    Private _list As DataGridView
    Private _lblStatus As Label
    Private _btnOk As Button
    Private _btnCancel As Button

End Class
