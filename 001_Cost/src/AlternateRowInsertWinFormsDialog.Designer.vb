Partial Class AlternateRowInsertWinFormsDialog
    Inherits System.Windows.Forms.Form

    Private lblRangeDisplay As System.Windows.Forms.Label
    Private lblSelectionSummary As System.Windows.Forms.Label
    Private nudIntervalRowCount As System.Windows.Forms.NumericUpDown
    Private nudInsertRowCount As System.Windows.Forms.NumericUpDown

End Class
