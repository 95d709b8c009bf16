''' <summary>
''' Shows the main material loss-rate table as a scrollable dialog, with one bordered section per
''' view-model section, and writes a row's rate into Excel when the row is double-clicked. The
''' constructor builds a fixed four-row frame: a summary bar, template download/import buttons, the
''' scroll area and a footer hint. It then fills the scroll area through RefreshDialogContent.
''' Resizing calls PerformSectionLayout, which rebuilds the section panels only when the usable
''' width changes; an import forces a rebuild so that new data appears. Each clickable cell carries
''' its write value in Tag, and Cell_DoubleClick passes that value to the view model inside an undo
''' capture around the current Excel selection.
''' </summary>
Public Class MaterialLossRateWinFormsDialog
    Private Const OuterPadding As Integer = 12
    Private Const SectionSpacing As Integer = 12
    Private Const SectionInset As Integer = 12
    Private Const SectionTopOffset As Integer = 32
    Private Const HeaderHeight As Integer = 24
    ''' <summary>
    ''' Height of every data row and of the two action buttons; rows are stacked with no gap between
    ''' them.
    ''' </summary>
    Private Const RowHeight As Integer = 28
    Private Const ColumnGap As Integer = 6
    Private ReadOnly ExcelGreen As System.Drawing.Color = System.Drawing.Color.FromArgb(33, 115, 70)
    Private ReadOnly RateColor As System.Drawing.Color = System.Drawing.Color.FromArgb(196, 89, 17)
    ''' <summary>
    ''' Supplies the summary text, the sections to draw, template export/import and the write for a
    ''' double-clicked value.
    ''' </summary>
    Private ReadOnly _viewModel As SELREREN.主材损耗率表.MaterialLossRateViewModel

    ''' <summary>
    ''' Width last used to build the table. It starts at -1 so that any real width, which is floored
    ''' at 420, counts as a change on the first layout.
    ''' </summary>
    Dim _lastContentWidth As Integer = -1
    ''' <summary>
    ''' The three table fonts are shared by every header and cell label across rebuilds, so
    ''' disposing old labels leaves them intact. They are released once, in DisposeTableFonts, when
    ''' the dialog is disposed.
    ''' </summary>
    Private ReadOnly _headerFont As New Drawing.Font("Microsoft YaHei UI", 8.5F, FontStyle.Bold)
    Private ReadOnly _rateFont As New Drawing.Font("Microsoft YaHei UI", 9.0F, FontStyle.Bold)
    Private ReadOnly _cellFont As New Drawing.Font("Microsoft YaHei UI", 8.75F)

    Public Sub New(viewModel As SELREREN.主材损耗率表.MaterialLossRateViewModel)
        ' The view model is stored before InitializeUI and the first refresh, because both read
        ' it.
        _viewModel = viewModel
        InitializeUI()
        ' Must follow InitializeUI: PerformSectionLayout returns without doing anything while the
        ' scroll and inner panels are still Nothing. Passing True builds the table even if the
        ' width check would skip it.
        RefreshDialogContent(True)
        ' Runs after the first table build, so the form already holds its content controls when
        ' the helper is applied.
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    Private Sub InitializeUI()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(
            Me,
            "主材损耗率表",
            New Size(760, 680),
            New Size(580, 450),
            Nothing,
            True,
            True)
        Me.MinimizeBox = True
        Me.DoubleBuffered = True
        _cellToolTip = WinFormsDialogHelper.CreateFeatureCellToolTip()

        ' Root grid rows: a fixed 38-pixel summary bar, an auto-sized action bar, the scroll area
        ' taking all remaining height, and a fixed 38-pixel footer.
        Dim rootLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .ColumnCount = 1,
            .RowCount = 4,
            .Padding = New Padding(12, 10, 12, 12),
            .Margin = New Padding(0)
        }
        rootLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        rootLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        Me.Controls.Add(rootLayout)

        Dim summaryPanel As New Panel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 0, 8),
            .Padding = New Padding(10, 6, 10, 6),
            .BackColor = Color.FromArgb(248, 248, 248)
        }
        WinFormsDialogHelper.AddFeatureBorder(summaryPanel, ExcelGreen)
        _summaryLabel = New Label() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.Transparent,
            .ForeColor = ExcelGreen,
            .Font = New Drawing.Font("Microsoft YaHei UI", 9.0F, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft,
            .AutoEllipsis = True
        }
        summaryPanel.Controls.Add(_summaryLabel)
        rootLayout.Controls.Add(summaryPanel, 0, 0)

        ' Two columns: the button strip keeps its natural width, and the hint label fills the
        ' rest, right-aligned and truncated with an ellipsis when space is short.
        Dim actionLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Margin = New Padding(0, 0, 0, 8),
            .BackColor = Color.White,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(0)
        }
        actionLayout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        actionLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        actionLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Dim actionButtons As New FlowLayoutPanel() With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .BackColor = Color.White,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }

        Dim templateButton As Button = WinFormsDialogHelper.CreateFeatureButton("下载模板", False)
        templateButton.Size = New Size(96, RowHeight)
        templateButton.Margin = New Padding(0, 0, 8, 0)
        AddHandler templateButton.Click, AddressOf DownloadTemplate_Click
        actionButtons.Controls.Add(templateButton)

        Dim importButton As Button = WinFormsDialogHelper.CreateFeatureButton("导入模板数据", True)
        importButton.Size = New Size(116, RowHeight)
        importButton.Margin = New Padding(0)
        AddHandler importButton.Click, AddressOf ImportTemplate_Click
        actionButtons.Controls.Add(importButton)
        actionLayout.Controls.Add(actionButtons, 0, 0)

        _actionHintLabel = New Label() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.Transparent,
            .ForeColor = Color.FromArgb(102, 102, 102),
            .TextAlign = ContentAlignment.MiddleRight,
            .Margin = New Padding(12, 4, 0, 0),
            .AutoEllipsis = True,
            .Text = "模板导入会覆盖当前保存的数据，界面与写入规则会同步刷新。"
        }
        actionLayout.Controls.Add(_actionHintLabel, 1, 0)
        rootLayout.Controls.Add(actionLayout, 0, 1)

        _scrollPanel = New Panel() With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .BackColor = Color.White,
            .Margin = New Padding(0),
            .TabStop = True
        }

        ' The inner panel holds the section panels at origin 0,0 inside the auto-scrolling outer
        ' panel. Its width is pinned through MinimumSize in PerformSectionLayout, and its height
        ' is set explicitly by BuildSectionedTable.
        _innerPanel = New Panel() With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Location = New Point(0, 0)
        }
        _scrollPanel.Controls.Add(_innerPanel)
        ' Wheel events are routed to the outer scroll panel from both panels here, and later from
        ' every section, header, divider and cell label, so the wheel scrolls the table wherever
        ' the pointer rests.
        WinFormsDialogHelper.AttachWheelScrollProxy(_scrollPanel, _scrollPanel)
        WinFormsDialogHelper.AttachWheelScrollProxy(_innerPanel, _scrollPanel)
        rootLayout.Controls.Add(_scrollPanel, 0, 2)

        Dim footerPanel As New Panel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 8, 0, 0),
            .Padding = New Padding(10, 4, 10, 4),
            .BackColor = Color.FromArgb(248, 248, 248)
        }
        WinFormsDialogHelper.AddFeatureBorder(footerPanel, Color.FromArgb(208, 214, 210))
        _footerLabel = New Label() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.Transparent,
            .ForeColor = Color.FromArgb(96, 96, 96),
            .Font = New Drawing.Font("Microsoft YaHei UI", 8.5F),
            .TextAlign = ContentAlignment.MiddleLeft,
            .AutoEllipsis = True,
            .Text = "双击有损耗率的高亮行写入数值；双击空损耗率单元格可在 Excel 中写入斜线。"
        }
        footerPanel.Controls.Add(_footerLabel)
        rootLayout.Controls.Add(footerPanel, 0, 3)

        ' Every resize reaches PerformSectionLayout, but it rebuilds only when the computed width
        ' differs from the cached width. A change in height alone just refreshes the scroll
        ' extent.
        AddHandler Me.Resize, AddressOf HandleDialogResize
        AddHandler Me.Disposed, AddressOf DisposeTableFonts
    End Sub

    Private Sub DisposeTableFonts(sender As Object, e As EventArgs)
        _headerFont.Dispose()
        _rateFont.Dispose()
        _cellFont.Dispose()
    End Sub

    Private Sub HandleDialogResize(sender As Object, e As EventArgs)
        PerformSectionLayout(False)
    End Sub

    ''' <summary>
    ''' Used at construction and after an import. Both paths pass True because the data may have
    ''' changed even when the width has not.
    ''' </summary>
    Private Sub RefreshDialogContent(Optional forceRebuild As Boolean = False)
        UpdateSummaryText()
        PerformSectionLayout(forceRebuild)
    End Sub

    Private Sub UpdateSummaryText()
        If _summaryLabel IsNot Nothing Then
            ' With no view model the summary is cleared rather than left showing older text.
            _summaryLabel.Text = If(_viewModel Is Nothing, "", _viewModel.GetSummaryText())
        End If
    End Sub

    Private Sub PerformSectionLayout(Optional forceRebuild As Boolean = False)
        If _scrollPanel Is Nothing OrElse _innerPanel Is Nothing Then Return

        ' Usable width is the scroll panel's client width minus 12 pixels on each side, floored at
        ' 420. For example, a 700-pixel client gives 676, while a 400-pixel client gives 420. In
        ' the second case the inner panel's minimum width becomes 444, which is wider than the
        ' client, so the panel scrolls horizontally.
        Dim availableWidth As Integer = Math.Max(420, _scrollPanel.ClientSize.Width - 12 - 12)
        _innerPanel.Padding = New Padding(12, 2, 12, 4)
        _innerPanel.MinimumSize = New Size(availableWidth + 12 + 12, 0)
        If forceRebuild OrElse availableWidth <> _lastContentWidth Then
            _lastContentWidth = availableWidth
            BuildSectionedTable(_innerPanel, availableWidth)
        End If
        ' The scroll extent follows the inner panel's pinned width and its current height plus 6,
        ' so the last section can be scrolled fully into view.
        _scrollPanel.AutoScrollMinSize = New Size(_innerPanel.MinimumSize.Width, _innerPanel.Height + 6)
    End Sub

    Private Sub BuildSectionedTable(parent As Panel, tableWidth As Integer)
        ' Layout is suspended while the old sections are removed and new ones are added, and
        ' resumed on both return paths.
        parent.SuspendLayout()
        ' The controls are copied to an array before Clear, because disposing while enumerating
        ' the live collection would change it. With no controls the array is empty and the loop
        ' does nothing.
        Dim oldControls(parent.Controls.Count - 1) As Control
        parent.Controls.CopyTo(oldControls, 0)
        parent.Controls.Clear()
        For Each oldControl As Control In oldControls
            ' Tooltips are detached only from the direct children of each old section, which are
            ' the header, divider and cell labels, before the section is disposed with them.
            For Each oldChild As Control In oldControl.Controls
                _cellToolTip.SetToolTip(oldChild, Nothing)
            Next
            oldControl.Dispose()
        Next

        Dim sections As List(Of SELREREN.主材损耗率表.MaterialLossRateSection) =
            If(_viewModel Is Nothing, New List(Of SELREREN.主材损耗率表.MaterialLossRateSection), _viewModel.Sections)
        ' With no sections a single centred message label replaces the table, and the inner panel
        ' is given a fixed 52-pixel height.
        If sections.Count = 0 Then
            Dim emptyLabel As New Label() With {
                .Text = "暂无可显示的主材损耗率数据。",
                .Location = New Point(0, 12),
                .Size = New Size(tableWidth, RowHeight),
                .ForeColor = Color.FromArgb(120, 120, 120),
                .BackColor = Color.Transparent,
                .TextAlign = ContentAlignment.MiddleCenter
            }
            parent.Controls.Add(emptyLabel)
            parent.Height = 52
            parent.ResumeLayout(True)
            Return
        End If

        ' Column space is tableWidth minus the 12-pixel insets on both sides and three 6-pixel
        ' gaps. For example, tableWidth 676 gives 634, split as 292, 63 and 89 by CInt rounding,
        ' with the remark column taking the remaining 190. The remark column absorbs rounding, so
        ' the four widths always sum exactly to contentWidth, and 12+634+18+12 fills 676.
        Dim contentWidth As Integer = Math.Max(420, tableWidth - 12 - 12 - 6 * 3)
        Dim projectWidth As Integer = CInt(contentWidth * 0.46R)
        Dim unitWidth As Integer = CInt(contentWidth * 0.1R)
        Dim rateWidth As Integer = CInt(contentWidth * 0.14R)
        Dim remarkWidth As Integer = contentWidth - projectWidth - unitWidth - rateWidth
        Dim widths As Integer() = {projectWidth, unitWidth, rateWidth, remarkWidth}
        Dim headerCaptions As String() = {"工程项目名称", "单位", "损耗率 F", "备注"}
        ' These alignments also serve as the cell alignments: text columns on the left, unit and
        ' rate centred.
        Dim headerAlignments As ContentAlignment() = {ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter, ContentAlignment.MiddleCenter, ContentAlignment.MiddleLeft}
        Dim totalHeight As Integer = 0

        For Each block As SELREREN.主材损耗率表.MaterialLossRateSection In sections
            ' Each section is placed directly below the previous one using the running
            ' totalHeight. Its height is overwritten once its rows are laid out.
            Dim sectionPanel As Panel = WinFormsDialogHelper.CreateFeatureSectionPanel(0, totalHeight, tableWidth, 0, block.Title)
            sectionPanel.AutoSize = True
            sectionPanel.AutoSizeMode = AutoSizeMode.GrowAndShrink
            sectionPanel.Width = tableWidth
            WinFormsDialogHelper.AttachWheelScrollProxy(sectionPanel, _scrollPanel)

            Dim headerX As Integer = 12
            ' Headers sit 32 pixels down the section panel. The two text columns, 0 and 3, get an
            ' extra 8-pixel left padding to match their cells.
            For i As Integer = 0 To headerCaptions.Length - 1
                Dim headerLabel As New Label() With {
                    .Text = headerCaptions(i),
                    .Location = New Point(headerX, 32),
                    .Size = New Size(widths(i), HeaderHeight),
                    .Font = _headerFont,
                    .ForeColor = Color.FromArgb(76, 84, 80),
                    .BackColor = Color.FromArgb(244, 249, 246),
                    .TextAlign = headerAlignments(i),
                    .Padding = New Padding(If(i = 0 OrElse i = 3, 8, 0), 0, 8, 0),
                    .AutoEllipsis = True
                }
                sectionPanel.Controls.Add(headerLabel)
                WinFormsDialogHelper.AttachWheelScrollProxy(headerLabel, _scrollPanel)
                headerX += widths(i) + 6
            Next

            ' A 1-pixel divider under the headers at y 32+24+2 = 58, spanning the same inset width
            ' as the columns.
            Dim headerBottom As New Panel() With {
                .Location = New Point(12, 32 + HeaderHeight + 2),
                .Size = New Size(tableWidth - 12 - 12, 1),
                .BackColor = Color.FromArgb(208, 220, 214)
            }
            sectionPanel.Controls.Add(headerBottom)
            WinFormsDialogHelper.AttachWheelScrollProxy(headerBottom, _scrollPanel)

            ' The first row starts at 62: the divider's y of 58, its 1-pixel height and a 3-pixel
            ' gap.
            Dim rowY As Integer = 32 + HeaderHeight + 2 + 1 + 3
            For rowIndex As Integer = 0 To block.Rows.Count - 1
                Dim rowData As SELREREN.主材损耗率表.MaterialLossRateRow = block.Rows(rowIndex)
                ' Even-numbered rows are white and odd-numbered rows slightly tinted. This base
                ' colour is what hover handlers restore.
                Dim rowBackColor As Color = If(rowIndex Mod 2 = 0, Color.White, Color.FromArgb(249, 251, 250))
                Dim rowHoverBackColor As Color = Color.FromArgb(232, 245, 238)
                ' A row is interactive as a whole only when its rate text is non-blank. Otherwise
                ' only its rate cell responds, as a diagonal cell.
                Dim hasRate As Boolean = Not String.IsNullOrWhiteSpace(rowData.RateText)
                Dim cellValues As String() = {rowData.ProjectName, rowData.UnitName, rowData.RateText, rowData.Remark}
                Dim rowLabels As New List(Of Label)()

                Dim cellX As Integer = 12
                For colIndex As Integer = 0 To cellValues.Length - 1
                    Dim cellLabel As New Label() With {
                        .Text = cellValues(colIndex),
                        .Location = New Point(cellX, rowY),
                        .Size = New Size(widths(colIndex), RowHeight),
                        .BackColor = rowBackColor,
                        .TextAlign = headerAlignments(colIndex),
                        .Padding = New Padding(If(colIndex = 0 OrElse colIndex = 3, 8, 0), 0, 8, 0),
                        .AutoEllipsis = True
                    }

                    If colIndex = 2 AndAlso hasRate Then
                        cellLabel.Font = _rateFont
                        cellLabel.ForeColor = RateColor
                    ElseIf colIndex = 0 Then
                        cellLabel.Font = _cellFont
                        cellLabel.ForeColor = Color.FromArgb(34, 34, 34)
                    Else
                        cellLabel.Font = _cellFont
                        cellLabel.ForeColor = Color.FromArgb(82, 82, 82)
                    End If
                    WinFormsDialogHelper.AttachLabelTextToolTip(cellLabel, _cellToolTip, cellValues(colIndex))

                    ' In a row with a rate, every cell, not only the rate column, carries the rate
                    ' text in Tag, opens the double-click write and joins the row-wide hover
                    ' group.
                    If hasRate Then
                        cellLabel.Tag = rowData.RateText
                        cellLabel.Cursor = Cursors.Hand
                        AddHandler cellLabel.DoubleClick, AddressOf Cell_DoubleClick
                        rowLabels.Add(cellLabel)
                    ElseIf colIndex = 2 Then
                        Dim diagonalLabel As Label = cellLabel
                        diagonalLabel.Tag = "DIAGONAL"
                        diagonalLabel.Cursor = Cursors.Hand
                        AddHandler diagonalLabel.DoubleClick, AddressOf Cell_DoubleClick
                        AddHandler diagonalLabel.MouseEnter, Sub(_sender As Object, _e As EventArgs) diagonalLabel.BackColor = Color.FromArgb(245, 246, 246)
                        AddHandler diagonalLabel.MouseLeave, Sub(_sender As Object, _e As EventArgs) diagonalLabel.BackColor = rowBackColor
                    End If
                    ' The For iteration variable is copied so each Paint lambda keeps its own
                    ' column index instead of sharing the loop variable.
                    Dim cellColumnIndex As Integer = colIndex
                    ' Every cell draws a bottom border line. Empty rate cells also draw a grey
                    ' diagonal, inset 6 pixels horizontally and 5 pixels vertically from the
                    ' corners.
                    AddHandler cellLabel.Paint, Sub(sender As Object, e As PaintEventArgs)
                                                     Dim targetLabel As Label = CType(sender, Label)
                                                     Using borderPen As New Pen(Color.FromArgb(236, 239, 237))
                                                         e.Graphics.DrawLine(borderPen, 0, targetLabel.Height - 1, targetLabel.Width, targetLabel.Height - 1)
                                                     End Using
                                                     If cellColumnIndex = 2 AndAlso Not hasRate Then
                                                         Using diagonalPen As New Pen(Color.FromArgb(182, 182, 182), 1.0F)
                                                             e.Graphics.DrawLine(diagonalPen, 6, 5, targetLabel.Width - 6, targetLabel.Height - 5)
                                                         End Using
                                                     End If
                                                 End Sub
                    sectionPanel.Controls.Add(cellLabel)
                    WinFormsDialogHelper.AttachWheelScrollProxy(cellLabel, _scrollPanel)
                    cellX += widths(colIndex) + 6
                Next

                If hasRate Then
                    AttachInteractiveRowState(rowLabels, rowBackColor, rowHoverBackColor)
                End If

                ' For example, a section with 3 rows ends with rowY at 62+84 = 146 and gets a
                ' height of 158 once the 12-pixel bottom margin is added.
                rowY += RowHeight
            Next

            sectionPanel.Height = rowY + 12
            parent.Controls.Add(sectionPanel)
            ' Sections are separated by 12 pixels. The final inner-panel height adds 4 pixels
            ' more, and PerformSectionLayout reads it for the scroll extent.
            totalHeight += sectionPanel.Height + 12
        Next

        parent.Height = totalHeight + 4
        parent.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Makes all cells of a rated row highlight together. Each handler closes over the same
    ''' rowLabels list, so entering any cell recolours the whole row.
    ''' </summary>
    Private Sub AttachInteractiveRowState(rowLabels As List(Of Label), rowBackColor As Color, hoverBackColor As Color)
        If rowLabels Is Nothing OrElse rowLabels.Count = 0 Then Return

        For Each rowLabel As Label In rowLabels
            AddHandler rowLabel.MouseEnter, Sub(_sender As Object, _e As EventArgs)
                                                For Each hoverLabel As Label In rowLabels
                                                    hoverLabel.BackColor = hoverBackColor
                                                Next
                                            End Sub
            ' Leave restores the base colour only if the cursor is not over any label of the row.
            ' Moving between cells of the same row therefore keeps the highlight, while crossing a
            ' 6-pixel gap resets it until the next cell's Enter fires.
            AddHandler rowLabel.MouseLeave, Sub(_sender As Object, _e As EventArgs)
                                                For Each checkLabel As Label In rowLabels
                                                    Dim labelRect As Rectangle = checkLabel.ClientRectangle
                                                    If labelRect.Contains(checkLabel.PointToClient(Cursor.Position)) Then Return
                                                Next
                                                For Each resetLabel As Label In rowLabels
                                                    resetLabel.BackColor = rowBackColor
                                                Next
                                            End Sub
        Next
    End Sub

    ''' <summary>
    ''' Asks for an .xlsx path and has the view model write the template there. Cancelling does
    ''' nothing, and any export error is reported in a message box instead of propagating.
    ''' </summary>
    Private Sub DownloadTemplate_Click(sender As Object, e As EventArgs)
        Try
            Using dialog As New SaveFileDialog()
                dialog.Filter = "Excel 文件|*.xlsx"
                dialog.Title = "保存主材损耗率表导入模板"
                dialog.FileName = "主材损耗率表导入模板.xlsx"
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                _viewModel.ExportTemplate(dialog.FileName)
                MessageBox.Show("模板已保存到：" & Environment.NewLine & dialog.FileName, "下载模板", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Using
        Catch ex As Exception
            MessageBox.Show("生成模板失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Imports a chosen workbook, which the hint text says replaces the saved data, then rebuilds
    ''' the table. Progress is shown around the synchronous import call.
    ''' </summary>
    Private Sub ImportTemplate_Click(sender As Object, e As EventArgs)
        Try
            Using dialog As New OpenFileDialog()
                dialog.Filter = "Excel 文件|*.xlsx;*.xlsm"
                dialog.Title = "选择要导入的主材损耗率模板"
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

                Dim progress As FeatureProgressDialog = Nothing
                Try
                    progress = New FeatureProgressDialog("主材损耗率表")
                    progress.Show(Me)
                    ' Both early status updates are posted before ImportTemplate runs, so the
                    ' dialog shows 45 percent for the whole duration of the import.
                    progress.UpdateStatus("正在读取导入模板...", 15)
                    progress.UpdateStatus("正在解析并保存数据...", 45)
                    Dim result As SELREREN.主材损耗率表.MaterialLossRateTemplateImportResult = _viewModel.ImportTemplate(dialog.FileName)
                    progress.UpdateStatus("正在刷新界面...", 82)
                    ' A forced rebuild is needed because the imported sections may change while
                    ' the width stays the same.
                    RefreshDialogContent(True)
                    progress.UpdateStatus("导入完成", 100)
                    progress.Close()
                    ' Clearing the reference after a normal close keeps the Finally block from
                    ' closing it a second time. On an exception the Finally block closes and
                    ' disposes it, and the outer Catch reports the error.
                    progress = Nothing
                    MessageBox.Show(
                        "导入成功：" & Environment.NewLine &
                        "分区数量：" & result.SectionCount.ToString() & " 个" & Environment.NewLine &
                        "规则条数：" & result.RowCount.ToString() & " 条",
                        "主材损耗率表",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Information)
                Finally
                    If progress IsNot Nothing Then
                        progress.Close()
                        progress.Dispose()
                    End If
                End Try
            End Using
        Catch ex As Exception
            MessageBox.Show("导入失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the clicked cell's Tag value through the view model. When an Excel selection range is
    ''' available, the write is wrapped in an undo capture.
    ''' </summary>
    Private Sub Cell_DoubleClick(sender As Object, e As EventArgs)
        Try
            Dim clickedLabel As Label = TryCast(sender, Label)
            If clickedLabel Is Nothing Then Exit Sub

            ' A null or blank Tag stops the handler here. Cells without a rate outside the rate
            ' column never reach this point, since they have no handler.
            Dim selection As String = (If(clickedLabel.Tag, "")).ToString().Trim()
            If selection.Length = 0 Then Exit Sub
            ' The undo capture is best effort. Any failure to get the application, the selection
            ' or the capture context leaves undoContext Nothing, and the write still goes ahead
            ' without undo support.
            Dim undoContext As AddInUndoSupport.UndoCaptureContext = Nothing
            Try
                Dim targetRange As Microsoft.Office.Interop.Excel.Range = Nothing
                Dim app As Microsoft.Office.Interop.Excel.Application = Nothing
                Try
                    app = Globals.ThisAddIn.Application
                Catch
                    app = Nothing
                End Try
                If app IsNot Nothing Then
                    Try
                        ' If the selection is not a Range, such as a shape, TryCast yields Nothing
                        ' and no undo context is created.
                        targetRange = TryCast(app.Selection, Microsoft.Office.Interop.Excel.Range)
                    Catch
                        targetRange = Nothing
                    End Try
                End If
                If targetRange IsNot Nothing Then
                    undoContext = AddInUndoSupport.BeginRangeFeatureExecution(
                        "主材损耗率表-双击写入",
                        targetRange,
                        AddInUndoSupport.LightweightUndoCaptureMode.ValuesOnly)
                End If
            Catch
                undoContext = Nothing
            End Try
            Dim result As SELREREN.主材损耗率表.MaterialLossRateWriteResult = Nothing
            ' The write itself runs inside RunWithoutUndo. Write errors returned by the view model
            ' are shown inside the callback, and result is read afterwards.
            AddInExecutionGuard.RunWithoutUndo(
                "主材损耗率表-双击写入",
                Sub()
                    result = _viewModel.ApplySelection(selection)
                    If result IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(result.ErrorMessage) Then
                        MessageBox.Show("写入失败：" & result.ErrorMessage, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End Sub)
            ' The undo record is completed only when at least one cell was written and a capture
            ' was started. A failure at this stage is a warning, because the values have already
            ' been written.
            If result IsNot Nothing AndAlso result.SuccessCount > 0 AndAlso undoContext IsNot Nothing Then
                Try
                    AddInUndoSupport.CompleteFeatureExecution(undoContext)
                Catch undoEx As Exception
                    MessageBox.Show("写入已完成，但撤销记录创建失败：" & undoEx.Message, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try
            End If
        Catch ex As Exception
            MessageBox.Show("操作失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
