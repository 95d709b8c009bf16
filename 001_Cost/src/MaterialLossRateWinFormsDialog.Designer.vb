Partial Class MaterialLossRateWinFormsDialog
    Inherits System.Windows.Forms.Form

    Dim _summaryLabel As System.Windows.Forms.Label
    Dim _actionHintLabel As System.Windows.Forms.Label
    Dim _scrollPanel As System.Windows.Forms.Panel
    Dim _innerPanel As System.Windows.Forms.Panel
    Dim _footerLabel As System.Windows.Forms.Label
    Dim _cellToolTip As System.Windows.Forms.ToolTip
End Class
