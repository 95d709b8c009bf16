Imports Excel = Microsoft.Office.Interop.Excel

Namespace 工作表工具.工作表对比
    ''' <summary>
    ''' 对比结果面板：显示统计数字与差异条目，单击条目定位到结果表单元格
    ''' </summary>
    Partial Public Class CompareResultWinFormsPanel
        Inherits UserControl

        Private _excelApp As Excel.Application
        ''' <summary>
        ''' The data is kept so GoToEntry can look up the result sheet name.
        ''' </summary>
        Private _data As CompareResultData

        Public Sub New()
            InitializeComponent()
        End Sub

        Public Sub SetExcelApp(app As Excel.Application)
            _excelApp = app
        End Sub

        Public Sub LoadData(data As CompareResultData)
            _data = data
            ' Every exit must pair BeginUpdate with EndUpdate. The early-return path calls it too,
            ' otherwise the list would stay frozen.
            _lstEntries.BeginUpdate()
            _lstEntries.Items.Clear()
            ' Nothing clears the labels and leaves an empty list. With _data also Nothing,
            ' GoToEntry then does nothing.
            If data Is Nothing Then
                _lblTitle.Text = "对比结果"
                _lblSummary.Text = ""
                _lstEntries.EndUpdate()
                Return
            End If
            _lblTitle.Text = $"{data.OldSheetName} → {data.NewSheetName}"
            _lblSummary.Text = $"差异合计：{data.TotalDiffs}" & vbCrLf &
                $"新增行：{data.AddedRows}  删除行：{data.DeletedRows}  修改行：{data.ModifiedRows}  移动行：{data.MovedRows}" & vbCrLf &
                $"修改单元格：{data.ModifiedCells}  新增列：{data.AddedCols}  删除列：{data.DeletedCols}" & vbCrLf &
                $"对比时间：{data.CompareTime}"
            For Each entry As CompareNavEntry In data.DiffEntries
                ' The first column holds the cell address and the second the description. Tag
                ' carries the entry to the click handler.
                Dim item As New ListViewItem(New String() {entry.CellAddress, entry.Description})
                item.BackColor = entry.EntryColor
                item.Tag = entry
                _lstEntries.Items.Add(item)
            Next
            _lstEntries.EndUpdate()
        End Sub

        ''' <summary>
        ''' 定位到结果表中的差异单元格（先找活动工作簿，再找其他打开的工作簿）
        ''' </summary>
        Private Sub GoToEntry(entry As CompareNavEntry)
            If _excelApp Is Nothing OrElse _data Is Nothing OrElse entry Is Nothing Then Return
            If String.IsNullOrEmpty(entry.CellAddress) Then Return
            Try
                Dim ws As Excel.Worksheet = Nothing
                Dim books As New List(Of Excel.Workbook)()
                ' The active workbook is searched first. It appears again in the full list, but
                ' the first match stops the search.
                If _excelApp.ActiveWorkbook IsNot Nothing Then books.Add(_excelApp.ActiveWorkbook)
                For Each wb As Excel.Workbook In _excelApp.Workbooks
                    books.Add(wb)
                Next
                For Each wb As Excel.Workbook In books
                    For Each sh As Object In wb.Worksheets
                        Dim candidate As Excel.Worksheet = TryCast(sh, Excel.Worksheet)
                        ' Sheet names match case-insensitively. The first matching book wins, so a
                        ' result sheet in the active workbook takes priority.
                        If candidate IsNot Nothing AndAlso String.Equals(candidate.Name, _data.ResultSheetName, StringComparison.OrdinalIgnoreCase) Then
                            ws = candidate
                            Exit For
                        End If
                    Next
                    If ws IsNot Nothing Then Exit For
                Next
                If ws Is Nothing Then Return
                ' The workbook and then the sheet are activated before Select, because
                ' Range.Select fails on a sheet that is not active.
                CType(ws.Parent, Excel.Workbook).Activate()
                ws.Activate()
                ' Any COM error, such as an address the sheet rejects, is swallowed, so the click
                ' has no effect.
                ws.Range(entry.CellAddress).Select()
            Catch
            End Try
        End Sub

        Private Sub lstEntries_Click(sender As Object, e As EventArgs) Handles _lstEntries.Click
            If _lstEntries.SelectedItems.Count = 0 Then Return
            ' TryCast gives Nothing for a tag that is not an entry, and GoToEntry then returns
            ' without action.
            GoToEntry(TryCast(_lstEntries.SelectedItems(0).Tag, CompareNavEntry))
        End Sub
    End Class
End Namespace
