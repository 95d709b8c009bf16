''' <summary>
''' Shows the main and secondary quote totals for each sheet in a grid, lets the user type an
''' adjustment factor for each secondary quote, and raises ApplyRequested so a subscriber can
''' rescale them. BuildGrid adds one column per distinct quote name found in the rows. It then adds
''' a summary row, an editable factor row, an adjusted-total row and a read-only row per sheet. The
''' apply button reads the factor row, stores each factor in _appliedFactors, puts only the relative
''' change into Factors and raises the event. RefreshRows rebuilds everything from new data, but
''' _appliedFactors is kept, so the factor row goes on showing the last applied values; rows are
''' later found by their first-column label, not by index.
''' </summary>
Friend Class RandomQuoteTotalsDialog
    Inherits Form

    Private Const ColumnSheetName As String = "SheetName"
    Private Const ColumnMainTotal As String = "MainTotal"

    Private _rows As List(Of RandomQuoteTotalRow)
    Private _quoteNames As List(Of String)
    Private ReadOnly _grid As DataGridView
    ''' <summary>
    ''' Holds the factor last applied to each quote. A quote with no entry counts as 1. It is never
    ''' cleared, so it survives every RefreshRows rebuild.
    ''' </summary>
    Private ReadOnly _appliedFactors As Dictionary(Of String, Decimal)
    ''' <summary>
    ''' Created lazily by the first AddAdjustedRow and reused by every later rebuild, so a rebuild
    ''' allocates no new font; it is disposed with the form.
    ''' </summary>
    Private _adjustedRowFont As Font

    ''' <summary>
    ''' Cleared at the start of each apply click, then filled with the ratio of new factor to last
    ''' applied factor for each quote whose factor changed; ApplyRequested handlers read it during
    ''' the event.
    ''' </summary>
    Public ReadOnly Property Factors As Dictionary(Of String, Decimal)

    Public Event ApplyRequested As EventHandler

    Public Sub New(rows As List(Of RandomQuoteTotalRow))
        ' A null list is treated as empty, so the grid still builds its label rows, showing zeros
        ' and no quote columns.
        _rows = If(rows, New List(Of RandomQuoteTotalRow)())
        _quoteNames = ResolveQuoteNames(_rows)
        ' Both dictionaries ignore case to match the case-insensitive Distinct in
        ' ResolveQuoteNames, so one quote name always maps to one factor.
        _appliedFactors = New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
        _Factors = New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
        ' Releases the shared bold font that the grid rows reference once the form itself goes
        ' away.
        AddHandler Disposed, Sub()
                                 If _adjustedRowFont IsNot Nothing Then
                                     _adjustedRowFont.Dispose()
                                     _adjustedRowFont = Nothing
                                 End If
                             End Sub

        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "总造价", New Size(860, 500), New Size(680, 380), Nothing, True, True)
        ' Set after the style helper so that it overrides any border style the helper applies,
        ' which keeps the dialog resizable.
        FormBorderStyle = FormBorderStyle.Sizable

        ' Three layout rows: a 32-pixel hint label, the grid taking all remaining height, and a
        ' 44-pixel button footer.
        Dim root = WinFormsDialogHelper.CreateFeatureRootLayout(New Padding(10), New RowStyle() {
            New RowStyle(SizeType.Absolute, 32),
            New RowStyle(SizeType.Percent, 100),
            New RowStyle(SizeType.Absolute, 44)})
        Controls.Add(root)

        root.Controls.Add(New Label() With {
            .Text = "第一行显示合计，第二行可分别输入每份副报价的调价系数，第三行显示调整后报价；一键调价后窗口保持打开。",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.FromArgb(70, 70, 70),
            .AutoEllipsis = True
        }, 0, 0)

        _grid = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .SelectionMode = DataGridViewSelectionMode.CellSelect,
            .ReadOnly = False
        }
        WinFormsDialogHelper.ApplyFeatureSummaryGridStyle(_grid)
        ' Must run after both dictionaries exist, because the factor row reads _appliedFactors
        ' while it is being built.
        BuildGrid()
        root.Controls.Add(_grid, 0, 1)

        Dim closeButton = WinFormsDialogHelper.CreateFeatureButton("关闭", False)
        closeButton.Width = 80
        ' Closing reports Cancel; applied factors have already reached subscribers through
        ' ApplyRequested, not through the dialog result.
        AddHandler closeButton.Click, Sub()
                                          DialogResult = DialogResult.Cancel
                                          Close()
                                      End Sub

        Dim applyButton = WinFormsDialogHelper.CreateFeatureButton("一键调价", True)
        applyButton.Width = 96
        AddHandler applyButton.Click, AddressOf ApplyButton_Click

        Dim footer = WinFormsDialogHelper.CreateFeatureFooterPanel(Nothing, New Control() {applyButton, closeButton}, 210)
        root.Controls.Add(footer, 0, 2)
    End Sub

    ''' <summary>
    ''' Replaces the data and rebuilds columns and rows; earlier applied factors stay in effect and
    ''' are shown again in the factor row.
    ''' </summary>
    Public Sub RefreshRows(rows As List(Of RandomQuoteTotalRow))
        _rows = If(rows, New List(Of RandomQuoteTotalRow)())
        _quoteNames = ResolveQuoteNames(_rows)
        BuildGrid()
    End Sub

    Private Sub BuildGrid()
        ' Columns are cleared too, since the new rows may carry a different set of quote names.
        _grid.Columns.Clear()
        _grid.Rows.Clear()

        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = ColumnSheetName,
            .HeaderText = "工作表名称",
            .ReadOnly = True,
            .FillWeight = 150
        })
        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = ColumnMainTotal,
            .HeaderText = "主报价",
            .ReadOnly = True,
            .FillWeight = 95
        })

        ' Quote columns are editable at column level only so that factor-row cells can be typed
        ' in; every other row locks its cells one by one.
        For Each quoteName In _quoteNames
            _grid.Columns.Add(New DataGridViewTextBoxColumn() With {
                .Name = GetQuoteColumnName(quoteName),
                .HeaderText = quoteName & "报价",
                .ReadOnly = False,
                .FillWeight = 95
            })
        Next

        ' Only the first summary row is used; when none exists, the summary and adjusted rows show
        ' zeros.
        Dim summary = _rows.FirstOrDefault(Function(item) item.IsSummary)
        AddSummaryRow(summary)
        AddFactorRow(summary)
        AddAdjustedRow(summary)
        For Each item In _rows.Where(Function(row) Not row.IsSummary)
            AddSheetRow(item)
        Next
    End Sub

    Private Sub AddSummaryRow(summary As RandomQuoteTotalRow)
        Dim rowIndex = AddTotalsRow("合计", If(summary Is Nothing, 0D, summary.MainTotal), summary)
        Dim row = _grid.Rows(rowIndex)
        row.Tag = summary
        WinFormsDialogHelper.ApplyFeatureSummaryRowStyle(row)
        For Each cell As DataGridViewCell In row.Cells
            cell.ReadOnly = True
        Next
    End Sub

    Private Sub AddFactorRow(summary As RandomQuoteTotalRow)
        Dim values As New List(Of Object) From {"调价系数", ""}
        For Each quoteName In _quoteNames
            ' The "0.####" format shows up to four decimals without trailing zeros, e.g. 1.05 as
            ' "1.05" and 1 as "1".
            values.Add(GetAppliedFactor(quoteName).ToString("0.####", System.Globalization.CultureInfo.CurrentCulture))
        Next

        Dim rowIndex = _grid.Rows.Add(values.ToArray())
        Dim row = _grid.Rows(rowIndex)
        row.DefaultCellStyle.BackColor = Color.FromArgb(255, 250, 232)
        row.Cells(ColumnSheetName).ReadOnly = True
        row.Cells(ColumnMainTotal).ReadOnly = True
        For Each quoteName In _quoteNames
            row.Cells(GetQuoteColumnName(quoteName)).ReadOnly = False
        Next
    End Sub

    Private Sub AddAdjustedRow(summary As RandomQuoteTotalRow)
        Dim values As New List(Of Object) From {"调整后报价", ""}
        For Each quoteName In _quoteNames
            ' The summary total already holds the applied factors: the ApplyRequested handler
            ' scales the sheet before the rows are rebuilt.
            values.Add(FormatMoney(GetQuoteTotal(summary, quoteName)))
        Next

        Dim rowIndex = _grid.Rows.Add(values.ToArray())
        Dim row = _grid.Rows(rowIndex)
        row.DefaultCellStyle.BackColor = Color.FromArgb(240, 247, 243)
        ' Built from the grid font, so the adjusted row matches the grid typeface but is bold.
        If _adjustedRowFont Is Nothing Then _adjustedRowFont = New Font(_grid.Font, FontStyle.Bold)
        row.DefaultCellStyle.Font = _adjustedRowFont
        For Each cell As DataGridViewCell In row.Cells
            cell.ReadOnly = True
        Next
    End Sub

    Private Sub AddSheetRow(item As RandomQuoteTotalRow)
        Dim rowIndex = AddTotalsRow(item.SheetName, item.MainTotal, item)
        Dim row = _grid.Rows(rowIndex)
        row.Tag = item
        row.DefaultCellStyle.BackColor = Color.FromArgb(248, 249, 250)
        For Each cell As DataGridViewCell In row.Cells
            cell.ReadOnly = True
        Next
    End Sub

    ''' <summary>
    ''' Gives back the new row index; a Nothing source gives 0.00 in every quote column.
    ''' </summary>
    Private Function AddTotalsRow(label As String, mainTotal As Decimal, source As RandomQuoteTotalRow) As Integer
        Dim values As New List(Of Object) From {label, FormatMoney(mainTotal)}
        For Each quoteName In _quoteNames
            values.Add(FormatMoney(GetQuoteTotal(source, quoteName)))
        Next
        Return _grid.Rows.Add(values.ToArray())
    End Function

    Private Sub ApplyButton_Click(sender As Object, e As EventArgs)
        Factors.Clear()
        ' The factor row is looked up by its label because its index depends on build order.
        Dim factorRow = FindRowByLabel("调价系数")
        If factorRow Is Nothing Then Return

        For Each quoteName In _quoteNames
            Dim factor As Decimal
            ' An empty cell parses as 1, so clearing a cell resets that quote to its unadjusted
            ' value.
            If Not TryParseFactor(Convert.ToString(factorRow.Cells(GetQuoteColumnName(quoteName)).Value, System.Globalization.CultureInfo.CurrentCulture), factor) Then
                MessageBox.Show(Me, quoteName & " 的调价系数无效。", "总造价", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            If factor <= 0 Then
                MessageBox.Show(Me, quoteName & " 的调价系数必须大于 0。", "总造价", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' The handler scales the values already in the sheet, so Factors gets the change from
            ' the last applied factor; only changes other than 1 go in, so a subscriber sees just
            ' the quotes to change, and pressing again with the same factors changes nothing.
            Dim change = factor / GetAppliedFactor(quoteName)
            _appliedFactors(quoteName) = factor
            If change <> 1D Then
                Factors(quoteName) = change
            End If
        Next

        ' No factor changed since the last apply, so no event is raised.
        If Factors.Count = 0 Then
            ' Refreshed anyway, so the adjusted row matches the current data even when nothing is
            ' sent.
            RefreshAdjustedRow()
            MessageBox.Show(Me, "没有需要应用的调价系数。", "总造价", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Handlers run synchronously, so the following refresh reads _rows after they return and
        ' picks up any totals they updated.
        RaiseEvent ApplyRequested(Me, EventArgs.Empty)
        RefreshAdjustedRow()
        MessageBox.Show(Me, "调价完成，总造价已重新计算。", "总造价", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub RefreshAdjustedRow()
        Dim summary = _rows.FirstOrDefault(Function(item) item.IsSummary)
        Dim adjustedRow = FindRowByLabel("调整后报价")
        If adjustedRow Is Nothing Then Return

        For Each quoteName In _quoteNames
            adjustedRow.Cells(GetQuoteColumnName(quoteName)).Value = FormatMoney(GetQuoteTotal(summary, quoteName))
        Next
    End Sub

    ''' <summary>
    ''' Compares first-column text ordinally and returns the first match, or Nothing when no row has
    ''' that label.
    ''' </summary>
    Private Function FindRowByLabel(label As String) As DataGridViewRow
        For Each row As DataGridViewRow In _grid.Rows
            If String.Equals(Convert.ToString(row.Cells(ColumnSheetName).Value, System.Globalization.CultureInfo.CurrentCulture), label, StringComparison.Ordinal) Then
                Return row
            End If
        Next
        Return Nothing
    End Function

    Private Function GetAppliedFactor(quoteName As String) As Decimal
        Dim factor = 1D
        ' TryGetValue sets factor to 0 when the key is missing, which is why the miss path returns
        ' 1 explicitly; blank names also get 1.
        If Not String.IsNullOrWhiteSpace(quoteName) AndAlso _appliedFactors.TryGetValue(quoteName, factor) Then
            Return factor
        End If
        Return 1D
    End Function

    Private Shared Function ResolveQuoteNames(rows As List(Of RandomQuoteTotalRow)) As List(Of String)
        If rows Is Nothing Then
            Return New List(Of String)()
        End If

        ' Gathers quote names from every row, summary included. Sheets listing different quotes
        ' still share one set of columns, ordered by suffix number first and then by name.
        Return rows.SelectMany(Function(item) item.QuoteTotals.Keys) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .OrderBy(Function(name) GetQuoteSortIndex(name)) _
            .ThenBy(Function(name) name, StringComparer.OrdinalIgnoreCase) _
            .ToList()
    End Function

    Private Shared Function GetQuoteTotal(row As RandomQuoteTotalRow, quoteName As String) As Decimal
        If row Is Nothing OrElse row.QuoteTotals Is Nothing Then Return 0D
        Dim amount As Decimal = 0D
        ' A quote a row does not carry stays 0 because TryGetValue leaves amount at its default.
        row.QuoteTotals.TryGetValue(quoteName, amount)
        Return amount
    End Function

    Private Shared Function FormatMoney(value As Decimal) As String
        ' Always two decimals in the current culture, e.g. 1234.5 becomes "1234.50".
        Return value.ToString("0.00", System.Globalization.CultureInfo.CurrentCulture)
    End Function

    Private Shared Function TryParseFactor(value As String, ByRef factor As Decimal) As Boolean
        Dim text = If(value, "").Trim()
        ' A blank entry means no adjustment, matching the factor of 1 that a quote with no applied
        ' entry gets.
        If text.Length = 0 Then
            factor = 1D
            Return True
        End If
        ' The current culture is tried first; if that fails, the invariant culture is tried, so a
        ' period decimal typed under a comma-decimal culture can still parse.
        Return Decimal.TryParse(text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, factor) OrElse
               Decimal.TryParse(text, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, factor)
    End Function

    Private Shared Function GetQuoteColumnName(quoteName As String) As String
        ' Spaces become underscores, e.g. "副 1" gives "Quote_副_1"; a null name gives "Quote_".
        Return "Quote_" & If(quoteName, "").Replace(" ", "_")
    End Function

    Private Shared Function GetQuoteSortIndex(quoteName As String) As Integer
        If String.IsNullOrWhiteSpace(quoteName) Then Return Integer.MaxValue
        Dim text = quoteName.Trim()
        Dim number As Integer
        ' "副12" sorts as 12, ahead of "副2"'s 2 only if smaller; names without a numeric suffix,
        ' such as "副A", get Integer.MaxValue and sort last alphabetically.
        If text.StartsWith("副", StringComparison.Ordinal) AndAlso Integer.TryParse(text.Substring(1), number) Then
            Return number
        End If
        Return Integer.MaxValue
    End Function

End Class
