Partial Class BatchDeleteEmptyWinFormsDialog
    Inherits System.Windows.Forms.Form

    Private lblRangeDisplay As System.Windows.Forms.Label
    Private lblSummary As System.Windows.Forms.Label
    Private btnExecute As System.Windows.Forms.Button

End Class
