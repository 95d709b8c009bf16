' Shows a resizable dialog that lays out pipe-fitting rules from a view model as one bordered
' section per group, each with three label columns. It also lets the user download or import an
' Excel template and write a row's formula into the current Excel selection. The constructor
' builds the fixed frame once, then RefreshDialogContent fills the summary and the table. Resizing
' calls PerformSectionLayout, which rebuilds the table only when the usable width changes. Each
' rebuild disposes the previous labels, clears their tooltips and disposes the fonts collected in
' _tableFonts. Double-clicking a cell of a row that has a formula multiplier passes that row's
' FormulaKey to the view model inside an undo capture.
Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms

Public Class PipeFittingTableWinFormsDialog
    Inherits Form

    ''' <summary>
    ''' Layout metrics in pixels used by BuildSectionedTable; SectionTopOffset places the header row
    ''' below the section title, and RowHeight sizes both the two action buttons and every data row.
    ''' </summary>
    Private Const OuterPadding As Integer = 12
    Private Const SectionSpacing As Integer = 12
    Private Const SectionInset As Integer = 12
    Private Const SectionTopOffset As Integer = 32
    Private Const HeaderHeight As Integer = 24
    Private Const RowHeight As Integer = 28
    Private Const ColumnGap As Integer = 6

    ''' <summary>
    ''' Green is used for the summary text and its border; AccentColor marks cells whose text
    ''' contains a multiplier.
    ''' </summary>
    Private ReadOnly ExcelGreen As Color = Color.FromArgb(33, 115, 70)
    Private ReadOnly AccentColor As Color = Color.FromArgb(196, 89, 17)
    ''' <summary>
    ''' Supplies summary text, sections, template export and import, and the selection write; the
    ''' display methods treat Nothing as an empty table.
    ''' </summary>
    Private ReadOnly _viewModel As SELREREN.管件表.PipeFittingTableViewModel
    Private _summaryLabel As Label
    Private _actionHintLabel As Label
    Private _scrollPanel As Panel
    Private _innerPanel As Panel
    Private _footerLabel As Label
    Private _cellToolTip As ToolTip
    ''' <summary>
    ''' Every font created during a table build is added here so ReleaseTableControls can dispose
    ''' them all before the next build.
    ''' </summary>
    Private ReadOnly _tableFonts As New List(Of Font)()
    ''' <summary>
    ''' Usable width of the last build; -1 matches no real width, so the first layout pass always
    ''' builds.
    ''' </summary>
    Private _lastContentWidth As Integer = -1

    Public Sub New(viewModel As SELREREN.管件表.PipeFittingTableViewModel)
        _viewModel = viewModel

        ' InitializeUI must run first, because RefreshDialogContent and PerformSectionLayout
        ' return early while the summary label and panels are still Nothing.
        InitializeUI()
        RefreshDialogContent(forceRebuild:=True)
        ' Runs after the first build, so the table labels already exist when it is called.
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    Private Sub InitializeUI()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "管件表", New Size(760, 640), New Size(560, 430), Nothing, True, True)
        MinimizeBox = True
        DoubleBuffered = True
        _cellToolTip = WinFormsDialogHelper.CreateFeatureCellToolTip()

        ' Four rows: a fixed 38-pixel summary bar, an auto-sized action row, the table area that
        ' takes all remaining height, and a fixed 38-pixel footer.
        Dim mainLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .ColumnCount = 1,
            .RowCount = 4,
            .Padding = New Padding(OuterPadding, 10, OuterPadding, OuterPadding),
            .Margin = New Padding(0)
        }
        mainLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        Controls.Add(mainLayout)

        Dim summaryPanel As New Panel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 0, 8),
            .Padding = New Padding(10, 6, 10, 6),
            .BackColor = Color.FromArgb(248, 248, 248)
        }
        WinFormsDialogHelper.AddFeatureBorder(summaryPanel, ExcelGreen)

        _summaryLabel = New Label With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.Transparent,
            .ForeColor = ExcelGreen,
            .Font = New Font("Microsoft YaHei UI", 9.0F, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft,
            .AutoEllipsis = True
        }
        summaryPanel.Controls.Add(_summaryLabel)
        mainLayout.Controls.Add(summaryPanel, 0, 0)

        ' Two columns: the auto-sized button strip on the left and the hint label filling the
        ' rest, right-aligned.
        Dim actionLayout As New TableLayoutPanel With {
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
        actionLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        actionLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Dim importButtonRow As New FlowLayoutPanel With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .BackColor = Color.White,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }

        Dim downloadTemplateButton As Button = WinFormsDialogHelper.CreateFeatureButton("下载模板", False)
        downloadTemplateButton.Size = New Size(96, RowHeight)
        downloadTemplateButton.Margin = New Padding(0, 0, 8, 0)
        AddHandler downloadTemplateButton.Click, AddressOf DownloadTemplate_Click
        importButtonRow.Controls.Add(downloadTemplateButton)

        Dim importTemplateButton As Button = WinFormsDialogHelper.CreateFeatureButton("导入模板数据", True)
        importTemplateButton.Size = New Size(116, RowHeight)
        importTemplateButton.Margin = New Padding(0)
        AddHandler importTemplateButton.Click, AddressOf ImportTemplate_Click
        importButtonRow.Controls.Add(importTemplateButton)
        actionLayout.Controls.Add(importButtonRow, 0, 0)

        _actionHintLabel = New Label With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.Transparent,
            .ForeColor = Color.FromArgb(102, 102, 102),
            .TextAlign = ContentAlignment.MiddleRight,
            .Margin = New Padding(12, 4, 0, 0),
            .AutoEllipsis = True,
            .Text = "模板导入会覆盖当前保存的数据，界面与写回规则会同步刷新。"
        }
        actionLayout.Controls.Add(_actionHintLabel, 1, 0)
        mainLayout.Controls.Add(actionLayout, 0, 1)

        ' _scrollPanel provides the scrolling; _innerPanel inside it auto-sizes to the built
        ' sections and is the parent that BuildSectionedTable fills.
        _scrollPanel = New Panel With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .BackColor = Color.White,
            .Margin = New Padding(0),
            .TabStop = True
        }
        _innerPanel = New Panel With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Location = New Point(0, 0)
        }
        _scrollPanel.Controls.Add(_innerPanel)
        ' Both panels are registered with _scrollPanel as the wheel target; every control built
        ' later in BuildSectionedTable is registered the same way.
        WinFormsDialogHelper.AttachWheelScrollProxy(_scrollPanel, _scrollPanel)
        WinFormsDialogHelper.AttachWheelScrollProxy(_innerPanel, _scrollPanel)
        mainLayout.Controls.Add(_scrollPanel, 0, 2)

        Dim footerPanel As New Panel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 8, 0, 0),
            .Padding = New Padding(10, 4, 10, 4),
            .BackColor = Color.FromArgb(248, 248, 248)
        }
        WinFormsDialogHelper.AddFeatureBorder(footerPanel, Color.FromArgb(208, 214, 210))

        _footerLabel = New Label With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.Transparent,
            .ForeColor = Color.FromArgb(96, 96, 96),
            .Font = New Font("Microsoft YaHei UI", 8.5F),
            .TextAlign = ContentAlignment.MiddleLeft,
            .AutoEllipsis = True,
            .Text = "双击高亮行，将对应系数公式写入 Excel 当前选区。"
        }
        footerPanel.Controls.Add(_footerLabel)
        mainLayout.Controls.Add(footerPanel, 0, 3)

        ' Every resize relays out, but the table is only rebuilt when the usable width changed.
        AddHandler Me.Resize, AddressOf HandleDialogResize
    End Sub

    Private Sub HandleDialogResize(sender As Object, e As EventArgs)
        PerformSectionLayout()
    End Sub

    ''' <summary>
    ''' Summary first, then layout; forceRebuild is passed through so a data change rebuilds even at
    ''' an unchanged width.
    ''' </summary>
    Private Sub RefreshDialogContent(Optional forceRebuild As Boolean = False)
        UpdateSummaryText()
        PerformSectionLayout(forceRebuild)
    End Sub

    Private Sub UpdateSummaryText()
        If _summaryLabel Is Nothing Then Return
        _summaryLabel.Text = If(_viewModel Is Nothing, "", _viewModel.GetSummaryText())
    End Sub

    ''' <summary>
    ''' Derives the table width from the scroll panel's client width, keeping 24 pixels of margin
    ''' with a floor of 360. For example, a client width of 700 gives 676, while 300 gives 360. The
    ''' inner panel's minimum width adds the 24 back, so narrow windows scroll horizontally instead
    ''' of squeezing columns.
    ''' </summary>
    Private Sub PerformSectionLayout(Optional forceRebuild As Boolean = False)
        If _scrollPanel Is Nothing OrElse _innerPanel Is Nothing Then Return

        Dim totalContentWidth As Integer = Math.Max(360, _scrollPanel.ClientSize.Width - 24)
        _innerPanel.Padding = New Padding(SectionInset, 2, SectionInset, 4)
        _innerPanel.MinimumSize = New Size(totalContentWidth + 24, 0)

        ' Height-only resizes skip the rebuild and only refresh the scroll extent below.
        If forceRebuild OrElse totalContentWidth <> _lastContentWidth Then
            _lastContentWidth = totalContentWidth
            BuildSectionedTable(_innerPanel, totalContentWidth)
        End If

        ' The scroll extent follows the inner panel's current height plus 6 pixels, so the bottom
        ' edge of the last section can be scrolled into view.
        _scrollPanel.AutoScrollMinSize = New Size(_innerPanel.MinimumSize.Width, _innerPanel.Height + 6)
    End Sub

    ''' <summary>
    ''' Replaces all children of parent with freshly built sections. Each section has headers from y
    ''' 32 to 56, a divider at 58 and data rows from 62 in steps of RowHeight; its height is the
    ''' last row's bottom plus 12. For example, two sections of 3 rows are each 158 high and sit at
    ''' y 0 and 170, giving parent a height of 344.
    ''' </summary>
    Private Sub BuildSectionedTable(parent As Panel, tableWidth As Integer)
        ' Layout is suspended while many labels are added and resumed once, in both the empty
        ' branch and the normal end.
        parent.SuspendLayout()
        ' Snapshot to an array before Clear, because Clear empties the collection the disposal
        ' loop needs.
        Dim oldControls As Control() = parent.Controls.Cast(Of Control)().ToArray()
        parent.Controls.Clear()
        ReleaseTableControls(oldControls)

        Dim sections As List(Of SELREREN.管件表.PipeFittingTableSection) =
            If(_viewModel Is Nothing, New List(Of SELREREN.管件表.PipeFittingTableSection)(), _viewModel.Sections)

        ' With no sections, a single centered message replaces the table and parent gets a fixed
        ' 52-pixel height.
        If sections.Count = 0 Then
            Dim emptyLabel As New Label With {
                .Text = "暂无可显示的管件表数据。",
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

        Dim columnTitles As String() = {"管材", "劳务划分", "管件甲供材记号"}
        Dim yPos As Integer = 0
        ' Width left after the 12-pixel left and right insets and two 6-pixel gaps, with a floor
        ' of 320, split 28%, 34% and the rest. For tableWidth 676 that is 640, split into 179, 218
        ' and 243. The last column absorbs rounding, so the columns end at 664, 12 short of the
        ' section edge.
        Dim tableContentWidth As Integer = Math.Max(320, tableWidth - 24 - 12)
        Dim materialWidth As Integer = CInt(Math.Round(tableContentWidth * 0.28))
        Dim laborWidth As Integer = CInt(Math.Round(tableContentWidth * 0.34))
        Dim supplyWidth As Integer = tableContentWidth - materialWidth - laborWidth
        Dim columnWidths As Integer() = {materialWidth, laborWidth, supplyWidth}

        For Each section As SELREREN.管件表.PipeFittingTableSection In sections
            Dim sectionPanel As Panel = WinFormsDialogHelper.CreateFeatureSectionPanel(0, yPos, tableWidth, 0, section.Title)
            sectionPanel.AutoSize = True
            sectionPanel.AutoSizeMode = AutoSizeMode.GrowAndShrink
            sectionPanel.Width = tableWidth
            WinFormsDialogHelper.AttachWheelScrollProxy(sectionPanel, _scrollPanel)

            ' Headers and cells both start at x 12 and advance by column width plus ColumnGap, so
            ' each header sits exactly above its column.
            Dim headerX As Integer = 12
            For i As Integer = 0 To columnTitles.Length - 1
                Dim headerLabel As New Label With {
                    .Text = columnTitles(i),
                    .Location = New Point(headerX, SectionTopOffset),
                    .Size = New Size(columnWidths(i), HeaderHeight),
                    .Font = New Font("Microsoft YaHei UI", 8.5F, FontStyle.Bold),
                    .ForeColor = Color.FromArgb(76, 84, 80),
                    .BackColor = Color.FromArgb(244, 249, 246),
                    .TextAlign = ContentAlignment.MiddleLeft,
                    .Padding = New Padding(8, 0, 8, 0),
                    .AutoEllipsis = True
                }
                ' Header fonts are tracked too, since each header creates its own font.
                _tableFonts.Add(headerLabel.Font)
                sectionPanel.Controls.Add(headerLabel)
                WinFormsDialogHelper.AttachWheelScrollProxy(headerLabel, _scrollPanel)
                headerX += columnWidths(i) + ColumnGap
            Next

            ' Spans from x 12 to tableWidth minus 12, matching the column area, between the header
            ' bottom at 56 and the first row at 62.
            Dim headerDivider As New Panel With {
                .Location = New Point(12, 58),
                .Size = New Size(tableWidth - 24, 1),
                .BackColor = Color.FromArgb(208, 220, 214)
            }
            sectionPanel.Controls.Add(headerDivider)
            WinFormsDialogHelper.AttachWheelScrollProxy(headerDivider, _scrollPanel)

            Dim rowYPos As Integer = 62
            For rowIndex As Integer = 0 To section.Rows.Count - 1
                Dim row As SELREREN.管件表.PipeFittingTableRow = section.Rows(rowIndex)
                ' rowIndex restarts at each section, so striping starts with white in every
                ' section; this color is also what the hover reset returns to.
                Dim rowBackColor As Color = If(rowIndex Mod 2 = 0, Color.White, Color.FromArgb(249, 251, 250))
                Dim rowHoverBackColor As Color = Color.FromArgb(232, 245, 238)
                ' Only rows with a formula multiplier get the hand cursor, the FormulaKey tag, the
                ' double-click handler and hover highlighting.
                Dim rowHasFormula As Boolean = SELREREN.管件表.PipeFittingTableCatalog.HasFormulaMultiplier(row)
                Dim rowValues As String() = {
                    row.MaterialName,
                    row.LaborDivision,
                    row.SupplyRule
                }
                Dim rowLabels As New List(Of Label)()
                Dim cellX As Integer = 12

                For colIndex As Integer = 0 To rowValues.Length - 1
                    Dim cellValue As String = rowValues(colIndex)
                    ' Accent styling applies only to the second and third columns and only when
                    ' the text contains an asterisk, so the material column is never highlighted.
                    Dim isFormulaCell As Boolean = colIndex > 0 AndAlso cellValue.Contains("*") AndAlso cellValue <> "无"
                    Dim cellLabel As New Label With {
                        .Text = cellValue,
                        .Location = New Point(cellX, rowYPos),
                        .Size = New Size(columnWidths(colIndex), RowHeight),
                        .BackColor = rowBackColor,
                        .TextAlign = ContentAlignment.MiddleLeft,
                        .Padding = New Padding(8, 0, 8, 0),
                        .AutoEllipsis = True,
                        .Cursor = If(rowHasFormula, Cursors.Hand, Cursors.Default)
                    }

                    If isFormulaCell Then
                        cellLabel.Font = New Font("Microsoft YaHei UI", 8.75F, FontStyle.Bold)
                        cellLabel.ForeColor = AccentColor
                    ElseIf colIndex = 0 Then
                        cellLabel.Font = New Font("Microsoft YaHei UI", 8.75F)
                        cellLabel.ForeColor = Color.FromArgb(34, 34, 34)
                    Else
                        cellLabel.Font = New Font("Microsoft YaHei UI", 8.75F)
                        cellLabel.ForeColor = Color.FromArgb(82, 82, 82)
                    End If
                    ' The font from whichever branch ran is tracked for disposal on the next
                    ' rebuild.
                    _tableFonts.Add(cellLabel.Font)
                    WinFormsDialogHelper.AttachLabelTextToolTip(cellLabel, _cellToolTip, cellValue)

                    If rowHasFormula Then
                        ' Every cell of the row carries the same key, so double-clicking any
                        ' column writes the same formula.
                        cellLabel.Tag = row.FormulaKey
                        AddHandler cellLabel.DoubleClick, AddressOf Cell_DoubleClick
                    End If

                    ' Draws a 1-pixel separator along each cell's bottom edge; the pen is created
                    ' and disposed on every paint.
                    AddHandler cellLabel.Paint,
                        Sub(sender As Object, e As PaintEventArgs)
                            Dim lbl As Label = DirectCast(sender, Label)
                            Using divLinePen As New Pen(Color.FromArgb(236, 239, 237))
                                e.Graphics.DrawLine(divLinePen, 0, lbl.Height - 1, lbl.Width, lbl.Height - 1)
                            End Using
                        End Sub

                    rowLabels.Add(cellLabel)
                    sectionPanel.Controls.Add(cellLabel)
                    WinFormsDialogHelper.AttachWheelScrollProxy(cellLabel, _scrollPanel)
                    cellX += columnWidths(colIndex) + ColumnGap
                Next

                ' Hover wiring needs the complete list of the row's labels, so it runs only after
                ' all three cells exist.
                If rowHasFormula Then
                    AttachInteractiveRowState(rowLabels, rowBackColor, rowHoverBackColor)
                End If

                rowYPos += RowHeight
            Next

            ' 12 pixels of bottom margin below the last row; with no rows, the height is 74.
            sectionPanel.Height = rowYPos + 12
            parent.Controls.Add(sectionPanel)
            yPos += sectionPanel.Height + SectionSpacing
        Next

        ' Final height drives the scroll extent computed afterwards in PerformSectionLayout.
        parent.Height = yPos + 4
        parent.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Clears tooltips and disposes the detached controls first, then the fonts of the previous
    ''' build. The fonts go last so no live label still refers to a disposed font, and the list is
    ''' cleared so each font is disposed once.
    ''' </summary>
    Private Sub ReleaseTableControls(oldControls As Control())
        For Each oldControl As Control In oldControls
            ReleaseToolTips(oldControl)
            oldControl.Dispose()
        Next
        For Each oldFont As Font In _tableFonts
            oldFont.Dispose()
        Next
        _tableFonts.Clear()
    End Sub

    Private Sub ReleaseToolTips(ctrl As Control)
        ' Unregisters the control and, recursively, all of its descendants from the shared
        ' tooltip, so it keeps no entries for disposed labels.
        If _cellToolTip IsNot Nothing Then _cellToolTip.SetToolTip(ctrl, Nothing)
        For Each child As Control In ctrl.Controls
            ReleaseToolTips(child)
        Next
    End Sub

    ''' <summary>
    ''' Makes all cells of a row highlight together. Entering any cell colors the whole row. Leaving
    ''' a cell resets the row only when the cursor is over none of its cells, for example in a
    ''' 6-pixel column gap or outside the row. The lambdas capture this row's label list and colors.
    ''' </summary>
    Private Sub AttachInteractiveRowState(rowLabels As List(Of Label), rowBackColor As Color, hoverBackColor As Color)
        If rowLabels Is Nothing OrElse rowLabels.Count = 0 Then Return

        For Each rowLabel As Label In rowLabels
            AddHandler rowLabel.MouseEnter,
                Sub(_sender As Object, _e As EventArgs)
                    For Each hoverLabel As Label In rowLabels
                        hoverLabel.BackColor = hoverBackColor
                    Next
                End Sub

            AddHandler rowLabel.MouseLeave,
                Sub(_sender As Object, _e As EventArgs)
                    Dim resetBackColor As Boolean = True
                    For Each trackedLabel As Label In rowLabels
                        ' Cursor.Position is in screen coordinates, so it is converted into each
                        ' label's client space before the hit test.
                        If trackedLabel.ClientRectangle.Contains(trackedLabel.PointToClient(Cursor.Position)) Then
                            resetBackColor = False
                            Exit For
                        End If
                    Next

                    If resetBackColor Then
                        For Each trackedLabel As Label In rowLabels
                            trackedLabel.BackColor = rowBackColor
                        Next
                    End If
                End Sub
        Next
    End Sub

    ''' <summary>
    ''' Asks for a target path and lets the view model write the template there. Cancelling returns
    ''' silently, and any exception, including one from the export, ends in an error box.
    ''' </summary>
    Private Sub DownloadTemplate_Click(sender As Object, e As EventArgs)
        Try
            Using saveDialog As New SaveFileDialog()
                saveDialog.Filter = "Excel 文件|*.xlsx"
                saveDialog.Title = "保存管件表导入模板"
                saveDialog.FileName = "管件表导入模板.xlsx"

                If saveDialog.ShowDialog(Me) <> DialogResult.OK Then Return

                _viewModel.ExportTemplate(saveDialog.FileName)
                MessageBox.Show("模板已保存到：" & Environment.NewLine & saveDialog.FileName,
                                "下载模板", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Using
        Catch ex As Exception
            MessageBox.Show("生成模板失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Imports the chosen workbook through the view model, then force-rebuilds the table, because
    ''' imported data can change rows without changing the width. Finally, it reports the section
    ''' and row counts from the result.
    ''' </summary>
    Private Sub ImportTemplate_Click(sender As Object, e As EventArgs)
        Try
            Using openDialog As New OpenFileDialog()
                openDialog.Filter = "Excel 文件|*.xlsx;*.xlsm"
                openDialog.Title = "选择要导入的管件表模板"
                If openDialog.ShowDialog(Me) <> DialogResult.OK Then Return

                ' Declared outside the inner Try so Finally can close and dispose it when the
                ' import or refresh throws; the exception still reaches the outer Catch and its
                ' message box.
                Dim progress As FeatureProgressDialog = Nothing
                Try
                    progress = New FeatureProgressDialog("管件表")
                    progress.Show(Me)
                    progress.UpdateStatus("正在读取导入模板...", 15)
                    progress.UpdateStatus("正在解析并保存数据...", 45)
                    Dim result As SELREREN.管件表.PipeFittingTemplateImportResult = _viewModel.ImportTemplate(openDialog.FileName)
                    progress.UpdateStatus("正在刷新界面...", 82)
                    RefreshDialogContent(forceRebuild:=True)
                    progress.UpdateStatus("导入完成", 100)
                    progress.Close()
                    ' Cleared after the normal close so Finally does not close it a second time.
                    progress = Nothing

                    MessageBox.Show("导入成功：" & Environment.NewLine &
                                    "专业分区：" & result.SectionCount.ToString() & " 个" & Environment.NewLine &
                                    "规则条数：" & result.RowCount.ToString() & " 条",
                                    "管件表", MessageBoxButtons.OK, MessageBoxIcon.Information)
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
    ''' Writes the formula of the double-clicked row into the Excel selection. Undo capture of the
    ''' selected range's values is attempted first; any failure to reach the application or
    ''' selection just leaves undoCtx as Nothing. The write itself runs inside RunWithoutUndo, and
    ''' the capture is completed only when something was written.
    ''' </summary>
    Private Sub Cell_DoubleClick(sender As Object, e As EventArgs)
        Try
            Dim cell As Label = TryCast(sender, Label)
            If cell Is Nothing Then Return

            ' A missing Tag is treated as an empty key, and the handler then does nothing.
            Dim formulaKey As String = If(cell.Tag, "").ToString().Trim()
            If formulaKey.Length = 0 Then Return

            Dim undoCtx As AddInUndoSupport.UndoCaptureContext = Nothing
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
                        ' When the selection is not a cell range, TryCast yields Nothing and no
                        ' undo capture begins.
                        targetRange = TryCast(DirectCast(app, Microsoft.Office.Interop.Excel._Application).Selection, Microsoft.Office.Interop.Excel.Range)
                    Catch
                        targetRange = Nothing
                    End Try
                End If

                If targetRange IsNot Nothing Then
                    undoCtx = AddInUndoSupport.BeginRangeFeatureExecution("管件表-双击写入", targetRange, AddInUndoSupport.LightweightUndoCaptureMode.ValuesOnly)
                End If
            Catch
                undoCtx = Nothing
            End Try

            Dim writeResult As SELREREN.管件表.PipeFittingWriteResult = Nothing
            ' The message branches cover three cases: no result or no cells read; cells that
            ' looked computable but failed to write, with LastError appended when present; and a
            ' selection without computable numeric cells.
            AddInExecutionGuard.RunWithoutUndo("管件表-双击写入", Sub()
                                                                    writeResult = _viewModel.ApplySelection(formulaKey)
                                                                    If writeResult Is Nothing OrElse Not writeResult.AnyWritten Then
                                                                        If writeResult Is Nothing OrElse writeResult.TotalCells = 0 Then
                                                                            MessageBox.Show("未能读取到选区单元格，请确认当前选中的是单元格区域。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                                        ElseIf writeResult.CandidateCells > 0 Then
                                                                            Dim msg As String = "检测到选中区域存在可计算的数值/公式，但写入失败。可能原因：单元格受保护、合并单元格、或公式/格式不支持写入。"
                                                                            If Not String.IsNullOrWhiteSpace(writeResult.LastError) Then
                                                                                msg &= Environment.NewLine & Environment.NewLine & "失败原因：" & writeResult.LastError
                                                                            End If
                                                                            MessageBox.Show(msg, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                                                        Else
                                                                            MessageBox.Show("选中区域未找到可计算的数值单元格。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                                        End If
                                                                    End If
                                                                End Sub)

            ' A failed undo record only raises a warning, because the cells have already been
            ' written at this point.
            If writeResult IsNot Nothing AndAlso writeResult.AnyWritten AndAlso undoCtx IsNot Nothing Then
                Try
                    AddInUndoSupport.CompleteFeatureExecution(undoCtx)
                Catch ex As Exception
                    MessageBox.Show("写入已完成，但撤销记录创建失败：" & ex.Message, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try
            End If
        Catch ex As Exception
            ' Catches anything not handled above, including exceptions raised while the view model
            ' writes the selection.
            MessageBox.Show("写入失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
