' Drives a dialog that removes rows or columns whose cells are all empty within the current Excel
' selection, as chosen by the BatchDeleteEmptyMode given to the constructor. It keeps no state
' beyond the mode, the feature name derived from it and the Excel reference. The selection label
' is read again through BatchDeleteEmptyUseCase whenever Excel reports a change or the refresh
' button is pressed. Execution first asks for a Yes/No confirmation, then runs
' BatchDeleteEmptyUseCase.Execute inside AddInExecutionGuard.RunWithoutUndo and shows the returned
' message.
Imports System.Drawing
Imports System.Windows.Forms
Imports Cost.零星工具箱.批量处理.[Shared]

''' <summary>
''' 批量删除空行/空列的 WinForms 对话框，共用一份 UI，按 mode 切换文案。
''' </summary>
Public Class BatchDeleteEmptyWinFormsDialog

    Private ReadOnly _mode As BatchDeleteEmptyMode
    Private ReadOnly _featureName As String
    Private _excelApp As Microsoft.Office.Interop.Excel.Application

    Public Sub New(mode As BatchDeleteEmptyMode)
        _mode = mode
        ' Only Rows selects the row title, and any other mode value gets the column title. The
        ' chosen name also serves as the window title, the execute button text and the guard name.
        _featureName = If(mode = BatchDeleteEmptyMode.Rows, "批量删除空行", "批量删除空列")
        ' No selection is read here, so the label keeps its placeholder until SetExcelApp or a
        ' refresh.
        InitializeUI()
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    ''' <summary>
    ''' Keeps the Excel reference, follows its selection until the dialog closes, and refreshes now.
    ''' </summary>
    Public Sub SetExcelApp(app As Microsoft.Office.Interop.Excel.Application)
        _excelApp = app
        DialogExcelSelection.FollowSelection(Me, app, AddressOf Excel_SheetSelectionChange)
        RefreshSelectionInfo()
    End Sub

    Private Sub Excel_SheetSelectionChange(sh As Object, target As Microsoft.Office.Interop.Excel.Range)
        ' The event's target range is not used; RefreshSelectionInfo reads the selection from
        ' _excelApp instead. The call is queued with BeginInvoke when it arrives off the UI
        ' thread.
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() RefreshSelectionInfo())
            Return
        End If
        RefreshSelectionInfo()
    End Sub

    Private Sub InitializeUI()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, _featureName, New System.Drawing.Size(500, 250), New System.Drawing.Size(440, 230), Nothing, True, True)
        Me.MinimizeBox = True

        Dim mainPanel As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4,
            .Padding = New Padding(16, 12, 16, 12)
        }
        mainPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))
        mainPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        mainPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
        mainPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))
        Me.Controls.Add(mainPanel)

        ' Starts with a placeholder that the first selection read replaces.
        lblRangeDisplay = New Label With {
            .Dock = DockStyle.Fill,
            .AutoEllipsis = True,
            .BackColor = Color.Transparent,
            .ForeColor = Color.FromArgb(33, 115, 70),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Text = "当前选区: (无)"
        }
        mainPanel.Controls.Add(lblRangeDisplay, 0, 0)

        Dim sectionPanel = WinFormsDialogHelper.CreateFeatureSectionPanel(0, 0, 460, 90, Color.FromArgb(33, 115, 70))
        sectionPanel.Dock = DockStyle.Fill
        WinFormsDialogHelper.AddSectionTitle(sectionPanel, "处理范围")

        ' The summary text is chosen once from the mode and never changes afterwards.
        lblSummary = New Label With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(16, 34, 16, 8),
            .BackColor = Color.Transparent,
            .TextAlign = ContentAlignment.TopLeft,
            .Text = If(_mode = BatchDeleteEmptyMode.Rows, "删除选区内全部单元格为空的整行。", "删除选区内全部单元格为空的整列。")
        }
        sectionPanel.Controls.Add(lblSummary)
        mainPanel.Controls.Add(sectionPanel, 0, 1)

        Dim warningLabel As New Label With {
            .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(96, 96, 96),
            .BackColor = Color.Transparent,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Text = "提示：该操作会删除工作表整行或整列，请先确认当前选区。"
        }
        mainPanel.Controls.Add(warningLabel, 0, 2)

        btnExecute = WinFormsDialogHelper.CreateFeatureButton(_featureName, True)
        btnExecute.MinimumSize = New Size(116, 30)
        btnExecute.AutoSize = True
        AddHandler btnExecute.Click, AddressOf BtnExecute_Click

        Dim btnRefresh = WinFormsDialogHelper.CreateFeatureButton("刷新选区", False)
        btnRefresh.MinimumSize = New Size(88, 30)
        btnRefresh.AutoSize = True
        AddHandler btnRefresh.Click, Sub() RefreshSelectionInfo()

        mainPanel.Controls.Add(CreateFooterPanel(btnRefresh, btnExecute), 0, 3)
        Me.AcceptButton = btnExecute
    End Sub

    Private Function CreateFooterPanel(refreshButton As Button, executeButton As Button) As TableLayoutPanel
        Dim footerPanel As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1,
            .Padding = Padding.Empty
        }
        footerPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        footerPanel.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        footerPanel.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))

        refreshButton.Margin = New Padding(0, 4, 8, 0)
        executeButton.Margin = New Padding(0, 4, 2, 0)
        footerPanel.Controls.Add(refreshButton, 1, 0)
        footerPanel.Controls.Add(executeButton, 2, 0)
        Return footerPanel
    End Function

    Private Sub RefreshSelectionInfo()
        ' Returns quietly if it is called before the label exists.
        If lblRangeDisplay Is Nothing Then Return
        lblRangeDisplay.Text = BatchDeleteEmptyUseCase.GetSelectionDisplay(_excelApp)
    End Sub

    Private Sub BtnExecute_Click(sender As Object, e As EventArgs)
        ' Whole sheet rows or columns are deleted, so a Yes/No prompt comes first. Any answer
        ' other than Yes returns without running anything.
        Dim result = MessageBox.Show(Me, "确定要执行""" & _featureName & """吗？", "确认操作", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result <> DialogResult.Yes Then Return

        AddInExecutionGuard.RunWithoutUndo(_featureName, Sub()
            Dim executionResult = BatchDeleteEmptyUseCase.Execute(_excelApp, _mode)
            ' MessageKind is passed directly as the icon argument, with no mapping step like the
            ' one the insert dialogs use.
            MessageBox.Show(
                Me,
                executionResult.Message,
                If(String.IsNullOrWhiteSpace(executionResult.Caption), "提示", executionResult.Caption),
                MessageBoxButtons.OK,
                executionResult.MessageKind)
            ' Refreshes the label after the sheet has changed.
            RefreshSelectionInfo()
        End Sub)
    End Sub

End Class
