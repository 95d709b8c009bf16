' Lets the user browse a hierarchy of bill template nodes and pick one template item. A search box
' sits above a split view with a tree on the left and a read-only grid on the right. Selecting a
' tree node lists the items of that node and all its descendants, and typing in the search box
' filters the grid. Double-clicking a row raises TemplateItemPicked; the dialog itself does not
' close. Import, data export and blank template export go through BillTemplateStore, and a
' successful import rebuilds the tree and grid from the store.
Imports System.Drawing
Imports System.Windows.Forms
Imports Cost.工作表工具.一键提量

''' <summary>
''' Carries the template item the user double-clicked to TemplateItemPicked subscribers.
''' </summary>
Friend Class BillTemplateItemPickedEventArgs
    Inherits EventArgs

    Friend ReadOnly Property Item As BillTemplateItem

    Friend Sub New(item As BillTemplateItem)
        Me.Item = item
    End Sub
End Class

Friend Class BillTemplatePickerDialog

    ''' <summary>
    ''' Raised once for each double-click on a data row. Subscribers decide what to do with the
    ''' item, because the dialog stays open.
    ''' </summary>
    Friend Event TemplateItemPicked As EventHandler(Of BillTemplateItemPickedEventArgs)

    ''' <summary>
    ''' Root nodes shown in the tree. Replaced wholesale by ReloadNodes after an import, and never
    ''' Nothing because the constructor substitutes an empty list.
    ''' </summary>
    Private _nodes As List(Of BillTemplateNode)

    Friend Sub New(nodes As List(Of BillTemplateNode))
        ' A null list becomes empty so LoadTree and GetAllItems can iterate it without checks.
        _nodes = If(nodes, New List(Of BillTemplateNode)())
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "清单模板", New Size(980, 640), New Size(760, 520), Nothing, True, False)
        MinimizeBox = True
        ShowInTaskbar = False

        Dim root = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(12, 10, 12, 12),
            .BackColor = Color.White
        }
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        Controls.Add(root)

        Dim header = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 6,
            .RowCount = 1,
            .BackColor = Color.White,
            .Margin = New Padding(0, 0, 0, 8)
        }
        ' The first column holds the search box. The next four fixed 92-pixel columns hold the
        ' command buttons, and the last column absorbs the remaining width.
        header.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 220))
        header.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 92))
        header.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 92))
        header.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 92))
        header.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 92))
        header.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        root.Controls.Add(header, 0, 0)

        _search = New TextBox() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 8, 0)
        }
        WinFormsDialogHelper.ApplyFeatureTextBoxStyle(_search)
        ' The search text always re-filters the full item list from every root, not only the items
        ' of the node selected in the tree.
        AddHandler _search.TextChanged, Sub()
                                            LoadGrid(GetAllItems(_nodes))
                                        End Sub
        header.Controls.Add(_search, 0, 0)

        Dim importButton = CreateCommandButton("导入数据")
        Dim exportDataButton = CreateCommandButton("导出数据")
        Dim exportTemplateButton = CreateCommandButton("导出模板")
        Dim lineBreakButton = CreateCommandButton("一键换行")

        AddHandler importButton.Click, AddressOf ImportData
        AddHandler exportDataButton.Click, AddressOf ExportData
        AddHandler exportTemplateButton.Click, AddressOf ExportTemplate
        AddHandler lineBreakButton.Click, AddressOf ApplyOneClickLineBreak

        header.Controls.Add(importButton, 1, 0)
        header.Controls.Add(exportDataButton, 2, 0)
        header.Controls.Add(exportTemplateButton, 3, 0)
        header.Controls.Add(lineBreakButton, 4, 0)

        _split = New SplitContainer() With {
            .Dock = DockStyle.Fill,
            .Panel1MinSize = 80,
            .Panel2MinSize = 80,
            .BackColor = Color.White
        }
        root.Controls.Add(_split, 0, 1)

        _tree = New TreeView() With {
            .Dock = DockStyle.Fill,
            .HideSelection = False,
            .BorderStyle = BorderStyle.FixedSingle,
            .Font = New Font("Microsoft YaHei UI", 9.0F),
            .BackColor = Color.White,
            .ForeColor = Color.FromArgb(33, 33, 33)
        }
        AddHandler _tree.AfterSelect, AddressOf TreeAfterSelect
        _split.Panel1.Controls.Add(_tree)

        _grid = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .BackgroundColor = Color.White
        }
        WinFormsDialogHelper.ApplyFeaturePreviewGridStyle(_grid)
        _grid.Columns.Add("Seq", "序号")
        _grid.Columns.Add("Code", "项目编码")
        _grid.Columns.Add("Name", "项目名称")
        _grid.Columns.Add("Feature", "项目特征")
        _grid.Columns.Add("Unit", "单位")
        ApplyGridColumnLayout()
        AddHandler _grid.CellDoubleClick, AddressOf PickCurrentItem
        _split.Panel2.Controls.Add(_grid)

        ' LoadGrid runs after LoadTree, so the grid ends up showing every item rather than just
        ' the first node's items.
        LoadTree()
        LoadGrid(GetAllItems(_nodes))
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' The splitter is placed here rather than in the constructor because by OnShown the form
        ' has its laid-out size, so _split.Width reflects the real width.
        ApplyInitialSplitterDistance()
        BringToFront()
        Activate()
    End Sub

    Private Sub ApplyInitialSplitterDistance()
        If _split Is Nothing OrElse _split.IsDisposed Then Return

        ' Keeps the left pane near 130 pixels while respecting both minimum sizes. For a width of
        ' 600: maxLeft = max(80, 520) = 520 and preferredLeft = max(80, min(130, 520)) = 130. For
        ' a width of 150: maxLeft = max(80, 70) = 80, giving preferredLeft = 80.
        Dim maxLeft As Integer = Math.Max(_split.Panel1MinSize, _split.Width - _split.Panel2MinSize)
        Dim preferredLeft As Integer = Math.Max(_split.Panel1MinSize, Math.Min(130, maxLeft))
        ' The range check prevents SplitterDistance from throwing when the control is still too
        ' narrow or has zero width.
        If preferredLeft > 0 AndAlso preferredLeft < _split.Width Then _split.SplitterDistance = preferredLeft
    End Sub

    Private Sub ApplyGridColumnLayout()
        ' The layout looks columns up by name, so it is skipped unless all five columns exist.
        If _grid.Columns.Count < 5 Then Return

        ' Fill weights total 98, so Feature receives about 55/98 of the width beyond the minimum
        ' widths. The minimum widths stop narrow windows from collapsing any column.
        SetColumnFill("Seq", 54, 5)
        SetColumnFill("Code", 118, 13)
        SetColumnFill("Name", 180, 20)
        SetColumnFill("Feature", 460, 55)
        SetColumnFill("Unit", 52, 5)

        _grid.Columns("Feature").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        _grid.Columns("Feature").DefaultCellStyle.WrapMode = DataGridViewTriState.True
        _grid.Columns("Name").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        _grid.Columns("Unit").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        ' DisplayedCells combined with wrapping in Feature lets rows grow tall enough to show
        ' multi-line features, which the line-break command produces.
        _grid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCells
    End Sub

    Private Sub SetColumnFill(columnName As String, minWidth As Integer, fillWeight As Single)
        If Not _grid.Columns.Contains(columnName) Then Return

        Dim column = _grid.Columns(columnName)
        column.MinimumWidth = minWidth
        column.FillWeight = fillWeight
    End Sub

    Private Shared Function CreateCommandButton(text As String) As Button
        Dim commandButton = WinFormsDialogHelper.CreateFeatureButton(text, False)
        commandButton.Dock = DockStyle.Fill
        commandButton.Margin = New Padding(0, 0, 8, 0)
        Return commandButton
    End Function

    Private Sub LoadTree()
        _tree.Nodes.Clear()

        For Each node In _nodes
            _tree.Nodes.Add(CreateTreeNode(node))
        Next

        ' Selecting the first root node raises AfterSelect if the tree handle exists, which loads
        ' that node's items into the grid.
        If _tree.Nodes.Count > 0 Then _tree.SelectedNode = _tree.Nodes(0)
    End Sub

    Private Function CreateTreeNode(node As BillTemplateNode) As TreeNode
        ' Each tree node keeps its BillTemplateNode in Tag. TreeAfterSelect reads it back from
        ' there, and the tree is built recursively to the full depth.
        Dim treeItem = New TreeNode(If(node.Name, "")) With {
            .Tag = node
        }

        For Each child In node.Children
            treeItem.Nodes.Add(CreateTreeNode(child))
        Next

        Return treeItem
    End Function

    Private Sub TreeAfterSelect(sender As Object, e As TreeViewEventArgs)
        Dim node = TryCast(e.Node.Tag, BillTemplateNode)
        ' A tree node without a BillTemplateNode tag falls back to showing all items.
        If node Is Nothing Then
            LoadGrid(GetAllItems(_nodes))
        Else
            LoadGrid(GetNodeItems(node))
        End If
    End Sub

    Private Sub LoadGrid(items As List(Of BillTemplateItem))
        ' The trimmed search text is matched case-sensitively as a substring of name, code or
        ' feature text, with null fields treated as empty. An empty keyword shows every item.
        Dim keyword = _search.Text.Trim()
        _grid.Rows.Clear()

        For Each item In items
            If keyword.Length > 0 AndAlso
                Not (If(item.ProjectName, "").Contains(keyword) OrElse
                     If(item.ProjectCode, "").Contains(keyword) OrElse
                     If(item.FeatureText, "").Contains(keyword)) Then Continue For

            Dim rowIndex = _grid.Rows.Add(item.SequenceText, item.ProjectCode, item.ProjectName, item.FeatureText, item.UnitText)
            ' Each row keeps its item in Tag so PickCurrentItem can return the object rather than
            ' the cell text.
            _grid.Rows(rowIndex).Tag = item
        Next
    End Sub

    Private Sub ImportData(sender As Object, e As EventArgs)
        Using dialog = New OpenFileDialog()
            dialog.Title = "导入清单模板数据"
            dialog.Filter = "Excel 文件 (*.xlsx;*.xlsm)|*.xlsx;*.xlsm|所有文件 (*.*)|*.*"
            dialog.Multiselect = False
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return

            Try
                Dim importedCount As Integer = BillTemplateStore.ImportFromWorkbook(dialog.FileName)
                ' The store is the source after an import, so the nodes are reloaded from it
                ' instead of being merged into the current list. A failure leaves the current tree
                ' untouched and only shows a warning.
                ReloadNodes()
                MessageBox.Show(Me,
                                "导入完成，共导入 " & importedCount.ToString() & " 条清单模板明细。",
                                "清单模板",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show(Me,
                                "导入清单模板数据失败：" & ex.Message,
                                "清单模板",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    Private Sub ExportData(sender As Object, e As EventArgs)
        ExportWorkbook(True, "一键提量清单模板数据.xlsx", "导出数据完成")
    End Sub

    Private Sub ExportTemplate(sender As Object, e As EventArgs)
        ExportWorkbook(False, "一键提量清单模板.xlsx", "导出模板完成")
    End Sub

    ''' <summary>
    ''' Shared by both export buttons. includeExistingData selects between exporting the stored
    ''' items and exporting an empty template, and the count shown comes from the store's return
    ''' value.
    ''' </summary>
    Private Sub ExportWorkbook(includeExistingData As Boolean, defaultFileName As String, successPrefix As String)
        Using dialog = New SaveFileDialog()
            dialog.Title = If(includeExistingData, "导出清单模板数据", "导出清单模板格式")
            dialog.Filter = "Excel 工作簿 (*.xlsx)|*.xlsx"
            dialog.FileName = defaultFileName
            dialog.OverwritePrompt = True
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return

            Try
                Dim exportedCount As Integer = BillTemplateStore.ExportTemplate(dialog.FileName, includeExistingData)
                Dim detail = "，共导出 " & exportedCount.ToString() & " 条清单模板明细，并包含填写说明。"
                MessageBox.Show(Me,
                                successPrefix & detail,
                                "清单模板",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show(Me,
                                If(includeExistingData, "导出清单模板数据失败：", "导出清单模板失败：") & ex.Message,
                                "清单模板",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    Private Sub ReloadNodes()
        _nodes = BillTemplateStore.LoadNodes()
        LoadTree()
        LoadGrid(GetAllItems(_nodes))
    End Sub

    Private Sub PickCurrentItem(sender As Object, e As DataGridViewCellEventArgs)
        ' Double-clicking a column header gives RowIndex -1, so header clicks are ignored.
        If e.RowIndex < 0 OrElse e.RowIndex >= _grid.Rows.Count Then Return

        Dim item = TryCast(_grid.Rows(e.RowIndex).Tag, BillTemplateItem)
        If item Is Nothing Then Return

        RaiseEvent TemplateItemPicked(Me, New BillTemplateItemPickedEventArgs(item))
    End Sub

    Private Sub ApplyOneClickLineBreak(sender As Object, e As EventArgs)
        ' Works on the selected cells, or on the current cell alone when nothing is selected. Only
        ' the Name and Feature columns are rewritten, and only the displayed cell values change,
        ' not the underlying BillTemplateItem.
        If _grid.CurrentCell Is Nothing Then Return

        Dim cells = New List(Of DataGridViewCell)()
        If _grid.SelectedCells IsNot Nothing AndAlso _grid.SelectedCells.Count > 0 Then
            For Each cell As DataGridViewCell In _grid.SelectedCells
                If cell.RowIndex >= 0 AndAlso cell.ColumnIndex >= 0 Then cells.Add(cell)
            Next
        End If

        If cells.Count = 0 Then cells.Add(_grid.CurrentCell)
        For Each cell In cells
            If Not IsLineBreakColumn(cell.ColumnIndex) Then Continue For

            Dim current = Convert.ToString(cell.Value)
            Dim updated = BuildLineBreakText(current)
            ' The cell is written only when the text actually changed, compared ordinally.
            If Not String.Equals(current, updated, StringComparison.Ordinal) Then cell.Value = updated
        Next
    End Sub

    Private Shared Function IsLineBreakColumn(columnIndex As Integer) As Boolean
        ' Indices 2 and 3 are the Name and Feature columns, following the order the columns are
        ' added in the constructor.
        Return columnIndex = 2 OrElse columnIndex = 3
    End Function

    ''' <summary>
    ''' Puts a CRLF after every full-width or ASCII semicolon, collapses repeated CRLFs, then trims
    ''' trailing line breaks. For example, "长1m；宽2m；" becomes "长1m；" CRLF "宽2m；". Text that already
    ''' has a break, such as "a;" CRLF "b", first becomes "a;" CRLF CRLF "b" and then collapses back
    ''' to one break.
    ''' </summary>
    Private Shared Function BuildLineBreakText(text As String) As String
        Dim result = If(text, "")
        If result.Length = 0 Then Return result

        result = result.Replace("；", "；" & vbCrLf)
        result = result.Replace(";", ";" & vbCrLf)

        ' The loop repeats because a single Replace pass on three consecutive CRLFs leaves two.
        Do While result.Contains(vbCrLf & vbCrLf)
            result = result.Replace(vbCrLf & vbCrLf, vbCrLf)
        Loop

        Return result.TrimEnd(ControlChars.Cr, ControlChars.Lf)
    End Function

    ''' <summary>
    ''' Depth-first collection: the node's own items come first, then each child's items in tree
    ''' order. An item listed under several nodes appears once for each listing.
    ''' </summary>
    Private Shared Function GetNodeItems(node As BillTemplateNode) As List(Of BillTemplateItem)
        Dim items = New List(Of BillTemplateItem)()
        If node Is Nothing Then Return items

        items.AddRange(node.Items)
        For Each child In node.Children
            items.AddRange(GetNodeItems(child))
        Next
        Return items
    End Function

    Private Shared Function GetAllItems(nodes As List(Of BillTemplateNode)) As List(Of BillTemplateItem)
        Dim items = New List(Of BillTemplateItem)()
        For Each node In nodes
            items.AddRange(GetNodeItems(node))
        Next
        Return items
    End Function
End Class
