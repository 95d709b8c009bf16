Partial Class AlternateColumnInsertWinFormsDialog
    Inherits System.Windows.Forms.Form

    Private lblRangeDisplay As System.Windows.Forms.Label
    Private lblSelectionSummary As System.Windows.Forms.Label
    Private nudIntervalColumnCount As System.Windows.Forms.NumericUpDown
    Private nudInsertColumnCount As System.Windows.Forms.NumericUpDown

End Class
