' Hosts the settings dialog that inserts whole rows at a fixed interval across the current Excel
' selection. An interval spinner and an insert-count spinner write into an
' AlternateRowInsertViewModel, which also keeps the selection snapshot that
' AlternateRowInsertUseCase reads. RefreshStateToControls renders that state back onto the labels
' and spinners. After construction the caller must pass the Excel application to SetExcelApp so
' that selection changes reach the dialog. The start button validates through the view model, runs
' the use case under AddInExecutionGuard.RunWithoutUndo, shows the result and reads the selection
' again.
Imports System.Drawing
Imports System.Windows.Forms
Imports Cost.零星工具箱.批量处理.批量隔行插行

Public Class AlternateRowInsertWinFormsDialog

    ''' <summary>
    ''' Holds all of the dialog's state: the current selection and the two row counts. Spinner
    ''' events, selection reads and the OK handler all update it.
    ''' </summary>
    Private ReadOnly _viewModel As New AlternateRowInsertViewModel()
    ''' <summary>
    ''' Nothing until SetExcelApp runs, and both the selection reads and the execution use it.
    ''' </summary>
    Private _excelApp As Microsoft.Office.Interop.Excel.Application

    Public Sub New()
        ' The controls must exist before RefreshSelectionInfo writes into them.
        InitializeUI()
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
        ' _excelApp has not been set yet, so this read runs without an application. SetExcelApp
        ' repeats it once the reference is known.
        RefreshSelectionInfo()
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
        ' The view model is written on the raising thread. Only the control updates are moved to
        ' the UI thread, which owns the WinForms controls.
        _viewModel.UpdateSelection(AlternateRowInsertUseCase.ReadSelection(target))
        If Me.InvokeRequired Then
            ' BeginInvoke queues the refresh without blocking the Excel event.
            Me.BeginInvoke(Sub() RefreshStateToControls())
            Return
        End If

        RefreshStateToControls()
    End Sub

    Private Sub RefreshSelectionInfo()
        ' Reads the selection from the application rather than from an event range. This runs at
        ' construction, after SetExcelApp, on refresh and after execution.
        _viewModel.UpdateSelection(AlternateRowInsertUseCase.ReadSelection(_excelApp))
        RefreshStateToControls()
    End Sub

    Private Sub RefreshStateToControls()
        lblRangeDisplay.Text = _viewModel.GetSelectionDisplayText()
        lblSelectionSummary.Text = _viewModel.GetSelectionSummaryText()
        ' Keeps the stored count inside the spinner's Minimum..Maximum, because
        ' NumericUpDown.Value rejects values outside it. For example, an interval of 0 becomes 1
        ' and an insert count of 5000 becomes 1000.
        Dim intervalValue = Math.Max(CInt(nudIntervalRowCount.Minimum), _viewModel.State.IntervalRowCount)
        If intervalValue > CInt(nudIntervalRowCount.Maximum) Then
            intervalValue = CInt(nudIntervalRowCount.Maximum)
        End If
        ' A changed value raises ValueChanged, which sends both spinner values back through
        ' UpdateFormState.
        nudIntervalRowCount.Value = intervalValue
        Dim insertValue = Math.Max(CInt(nudInsertRowCount.Minimum), _viewModel.State.InsertRowCount)
        If insertValue > CInt(nudInsertRowCount.Maximum) Then
            insertValue = CInt(nudInsertRowCount.Maximum)
        End If
        nudInsertRowCount.Value = insertValue
    End Sub

    Private Sub InitializeUI()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "批量隔行插行", New System.Drawing.Size(495, 300), New System.Drawing.Size(450, 260), Nothing, True, True)
        Me.MinimizeBox = True

        Dim mainPanel As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4,
            .Padding = New Padding(16, 12, 16, 12)
        }
        ' The rows give 112 px to the settings and 66 px to the selection lines. The note fills
        ' the remaining height and the footer buttons get 42 px.
        mainPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 112))
        mainPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 66))
        mainPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        mainPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))
        Me.Controls.Add(mainPanel)

        Dim inputPanel = WinFormsDialogHelper.CreateFeatureSectionPanel(0, 0, 390, 104, Color.FromArgb(33, 115, 70))
        inputPanel.Dock = DockStyle.Fill
        WinFormsDialogHelper.AddSectionTitle(inputPanel, "插行设置")
        ' The interval spinner defaults to 5 within 1..100000. The insert-count spinner defaults
        ' to 1 within 1..1000.
        AddNumericRow(inputPanel, "每隔多少行：", 38, nudIntervalRowCount, 5, 100000)
        AddNumericRow(inputPanel, "插入多少行：", 72, nudInsertRowCount, 1, 1000)
        mainPanel.Controls.Add(inputPanel, 0, 0)

        Dim infoPanel As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Margin = New Padding(0, 8, 0, 0)
        }
        infoPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        infoPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        ' The upper label shows the selection text and the lower one the selection summary from
        ' the view model.
        lblRangeDisplay = CreateInfoLabel()
        lblSelectionSummary = CreateInfoLabel()
        infoPanel.Controls.Add(lblRangeDisplay, 0, 0)
        infoPanel.Controls.Add(lblSelectionSummary, 0, 1)
        mainPanel.Controls.Add(infoPanel, 0, 1)

        Dim warningLabel = CreateInfoLabel()
        warningLabel.ForeColor = Color.FromArgb(96, 96, 96)
        warningLabel.Text = "说明：按当前选区的起止行执行整行插入；尾部不足一个间隔的部分不处理。"
        mainPanel.Controls.Add(warningLabel, 0, 2)

        Dim btnOK = WinFormsDialogHelper.CreateFeatureButton("开始插行", True)
        btnOK.MinimumSize = New Size(96, 30)
        btnOK.AutoSize = True
        AddHandler btnOK.Click, AddressOf BtnOK_Click

        Dim btnRefresh = WinFormsDialogHelper.CreateFeatureButton("刷新选区", False)
        btnRefresh.MinimumSize = New Size(88, 30)
        btnRefresh.AutoSize = True
        ' Re-reads the selection from _excelApp on demand.
        AddHandler btnRefresh.Click, Sub() RefreshSelectionInfo()
        mainPanel.Controls.Add(CreateFooterPanel(btnRefresh, btnOK), 0, 3)

        ' Enter triggers the same validated path as clicking the start button.
        Me.AcceptButton = btnOK
    End Sub

    ''' <summary>
    ''' numeric is ByRef so that the caller's field receives the created control. The handler reads
    ''' both fields by name, so either spinner pushes the complete pair.
    ''' </summary>
    Private Sub AddNumericRow(parent As Control, labelText As String, top As Integer, ByRef numeric As NumericUpDown, defaultValue As Integer, maximumValue As Integer)
        Dim label As New Label With {
            .Text = labelText,
            .Location = New Point(16, top),
            .Size = New Size(104, 24),
            .TextAlign = ContentAlignment.MiddleLeft
        }

        ' The default Value is set before the handler is attached, so no ValueChanged reaches the
        ' view model during construction.
        numeric = New NumericUpDown With {
            .Location = New Point(120, top - 2),
            .Size = New Size(100, 26),
            .Minimum = 1,
            .Maximum = maximumValue,
            .Value = defaultValue,
            .TextAlign = HorizontalAlignment.Center
        }
        AddHandler numeric.ValueChanged, Sub() _viewModel.UpdateFormState(CInt(nudIntervalRowCount.Value), CInt(nudInsertRowCount.Value))

        parent.Controls.Add(label)
        parent.Controls.Add(numeric)
    End Sub

    Private Function CreateInfoLabel() As Label
        Return New Label With {
            .Dock = DockStyle.Fill,
            .AutoEllipsis = True,
            .BackColor = Color.Transparent,
            .TextAlign = ContentAlignment.MiddleLeft
        }
    End Function

    Private Function CreateFooterPanel(refreshButton As Button, okButton As Button) As TableLayoutPanel
        Dim footerPanel As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1,
            .Padding = Padding.Empty
        }
        ' The first column takes all spare width, keeping the two auto-sized buttons
        ' right-aligned.
        footerPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        footerPanel.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        footerPanel.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))

        refreshButton.Margin = New Padding(0, 4, 8, 0)
        okButton.Margin = New Padding(0, 4, 2, 0)
        footerPanel.Controls.Add(refreshButton, 1, 0)
        footerPanel.Controls.Add(okButton, 2, 0)
        Return footerPanel
    End Function

    Private Sub BtnOK_Click(sender As Object, e As EventArgs)
        ' Syncs the on-screen values into the view model again so TryConfirm checks what the user
        ' sees.
        _viewModel.UpdateFormState(CInt(nudIntervalRowCount.Value), CInt(nudInsertRowCount.Value))
        Dim validationResult = _viewModel.TryConfirm()
        ' On failure the warning is shown and nothing is run against the workbook.
        If Not validationResult.IsValid Then
            MessageBox.Show(Me, validationResult.ErrorMessage, validationResult.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Execution, the result message and the selection refresh all happen inside one
        ' RunWithoutUndo callback named after the feature.
        AddInExecutionGuard.RunWithoutUndo("批量隔行插行", Sub()
            Dim result = AlternateRowInsertUseCase.Execute(_excelApp, validationResult.Options)
            ' An empty or whitespace caption falls back to the generic prompt title.
            MessageBox.Show(Me, result.Message, If(String.IsNullOrWhiteSpace(result.Caption), "提示", result.Caption), MessageBoxButtons.OK, ConvertMessageKindToIcon(result.MessageKind))
            ' Re-reads the selection because the sheet has just changed.
            RefreshSelectionInfo()
        End Sub)
    End Sub

    ''' <summary>
    ''' Translates the use case's message kind to a MessageBox icon, and unlisted kinds show no
    ''' icon.
    ''' </summary>
    Private Function ConvertMessageKindToIcon(kind As AlternateRowInsertMessageKind) As MessageBoxIcon
        Select Case kind
            Case AlternateRowInsertMessageKind.Information
                Return MessageBoxIcon.Information
            Case AlternateRowInsertMessageKind.Warning
                Return MessageBoxIcon.Warning
            Case AlternateRowInsertMessageKind.Error
                Return MessageBoxIcon.Error
            Case Else
                Return MessageBoxIcon.None
        End Select
    End Function
End Class
