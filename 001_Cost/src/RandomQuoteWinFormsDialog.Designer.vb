Partial Class RandomQuoteWinFormsDialog
    Private grid As DataGridView
    Private tabHost As FlowLayoutPanel
    Private btnLoad As Button
    Private btnImportAll As Button
    Private btnGenerate As Button
    Private btnTotals As Button
End Class
