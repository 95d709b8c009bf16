' Hosts the settings dialog that inserts whole columns at a fixed interval across the current
' Excel selection. Two spinners, one for the interval and one for the number of columns to insert,
' feed an AlternateColumnInsertViewModel. The same view model holds the latest selection that
' AlternateColumnInsertUseCase reads, and RefreshStateToControls copies all of that state back
' into the labels and spinners. A caller constructs the dialog and then calls SetExcelApp, so that
' selection changes in Excel keep the labels current. The start button validates through the view
' model, runs the use case inside AddInExecutionGuard.RunWithoutUndo, reports the result and reads
' the selection again.
Imports System.Drawing
Imports System.Windows.Forms
Imports Cost.零星工具箱.批量处理.批量隔列插列

Public Class AlternateColumnInsertWinFormsDialog

    ''' <summary>
    ''' Holds all of the dialog's state: the selection snapshot and the two counts. Spinner events,
    ''' selection reads and the OK handler all write to it.
    ''' </summary>
    Private ReadOnly _viewModel As New AlternateColumnInsertViewModel()
    ''' <summary>
    ''' Stays Nothing until SetExcelApp is called, and every selection read and the execution go
    ''' through this reference.
    ''' </summary>
    Private _excelApp As Microsoft.Office.Interop.Excel.Application

    Public Sub New()
        ' The UI is built first because RefreshSelectionInfo writes into the labels and spinners
        ' that InitializeUI creates.
        InitializeUI()
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
        ' _excelApp is still Nothing at this point, so this first read runs without an
        ' application. SetExcelApp reads again once the reference is set.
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
        ' The view model is updated on whatever thread raised the event. Only the control writes
        ' are marshalled, because WinForms controls must be touched from the thread that created
        ' them.
        _viewModel.UpdateSelection(AlternateColumnInsertUseCase.ReadSelection(target))
        If Me.InvokeRequired Then
            ' BeginInvoke queues the refresh and returns at once, so the Excel event handler does
            ' not wait on the dialog.
            Me.BeginInvoke(Sub() RefreshStateToControls())
            Return
        End If

        RefreshStateToControls()
    End Sub

    Private Sub RefreshSelectionInfo()
        ' Reads the selection from the application itself rather than from an event range. This
        ' runs at construction, after SetExcelApp, on the refresh button and after execution.
        _viewModel.UpdateSelection(AlternateColumnInsertUseCase.ReadSelection(_excelApp))
        RefreshStateToControls()
    End Sub

    Private Sub RefreshStateToControls()
        lblRangeDisplay.Text = _viewModel.GetSelectionDisplayText()
        lblSelectionSummary.Text = _viewModel.GetSelectionSummaryText()
        ' Clamps the stored count into the spinner's Minimum..Maximum before assigning it, because
        ' NumericUpDown.Value throws outside that range. For example, a stored interval of 0
        ' becomes 1 and 200000 becomes 100000.
        Dim intervalValue = Math.Max(CInt(nudIntervalColumnCount.Minimum), _viewModel.State.IntervalColumnCount)
        If intervalValue > CInt(nudIntervalColumnCount.Maximum) Then
            intervalValue = CInt(nudIntervalColumnCount.Maximum)
        End If
        ' Assigning a different value raises ValueChanged, whose handler pushes both spinner
        ' values back into the view model through UpdateFormState.
        nudIntervalColumnCount.Value = intervalValue
        Dim insertValue = Math.Max(CInt(nudInsertColumnCount.Minimum), _viewModel.State.InsertColumnCount)
        If insertValue > CInt(nudInsertColumnCount.Maximum) Then
            insertValue = CInt(nudInsertColumnCount.Maximum)
        End If
        nudInsertColumnCount.Value = insertValue
    End Sub

    Private Sub InitializeUI()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "批量隔列插列", New System.Drawing.Size(495, 300), New System.Drawing.Size(450, 260), Nothing, True, True)
        Me.MinimizeBox = True

        Dim mainPanel As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4,
            .Padding = New Padding(16, 12, 16, 12)
        }
        ' The rows give 112 px to the settings section and 66 px to the two info lines. The note
        ' takes the remaining height and the buttons get 42 px.
        mainPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 112))
        mainPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 66))
        mainPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        mainPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))
        Me.Controls.Add(mainPanel)

        Dim inputPanel = WinFormsDialogHelper.CreateFeatureSectionPanel(0, 0, 390, 104, Color.FromArgb(33, 115, 70))
        inputPanel.Dock = DockStyle.Fill
        WinFormsDialogHelper.AddSectionTitle(inputPanel, "插列设置")
        ' The interval spinner defaults to 5 and accepts 1 to 100000. The insert-count spinner
        ' defaults to 1 and accepts 1 to 1000.
        AddNumericRow(inputPanel, "每隔多少列：", 38, nudIntervalColumnCount, 5, 100000)
        AddNumericRow(inputPanel, "插入多少列：", 72, nudInsertColumnCount, 1, 1000)
        mainPanel.Controls.Add(inputPanel, 0, 0)

        Dim infoPanel As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Margin = New Padding(0, 8, 0, 0)
        }
        infoPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        infoPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        ' The upper line shows the selection text and the lower line its summary, both taken from
        ' the view model.
        lblRangeDisplay = CreateInfoLabel()
        lblSelectionSummary = CreateInfoLabel()
        infoPanel.Controls.Add(lblRangeDisplay, 0, 0)
        infoPanel.Controls.Add(lblSelectionSummary, 0, 1)
        mainPanel.Controls.Add(infoPanel, 0, 1)

        Dim warningLabel = CreateInfoLabel()
        warningLabel.ForeColor = Color.FromArgb(96, 96, 96)
        warningLabel.Text = "说明：按当前选区的起止列执行整列插入；尾部不足一个间隔的部分不处理。"
        mainPanel.Controls.Add(warningLabel, 0, 2)

        Dim btnOK = WinFormsDialogHelper.CreateFeatureButton("开始插列", True)
        btnOK.MinimumSize = New Size(96, 30)
        btnOK.AutoSize = True
        AddHandler btnOK.Click, AddressOf BtnOK_Click

        Dim btnRefresh = WinFormsDialogHelper.CreateFeatureButton("刷新选区", False)
        btnRefresh.MinimumSize = New Size(88, 30)
        btnRefresh.AutoSize = True
        ' Re-reads the selection from _excelApp on demand.
        AddHandler btnRefresh.Click, Sub() RefreshSelectionInfo()
        mainPanel.Controls.Add(CreateFooterPanel(btnRefresh, btnOK), 0, 3)

        ' Pressing Enter starts the insertion and goes through the same validation as a click.
        Me.AcceptButton = btnOK
    End Sub

    ''' <summary>
    ''' numeric is ByRef so the caller's field receives the new control. The handler reads both
    ''' spinner fields by name rather than this parameter, so a change in either spinner sends the
    ''' full pair.
    ''' </summary>
    Private Sub AddNumericRow(parent As Control, labelText As String, top As Integer, ByRef numeric As NumericUpDown, defaultValue As Integer, maximumValue As Integer)
        Dim label As New Label With {
            .Text = labelText,
            .Location = New Point(16, top),
            .Size = New Size(104, 24),
            .TextAlign = ContentAlignment.MiddleLeft
        }

        ' Value is set in the initializer before the handler is attached, so the default is not
        ' pushed to the view model from here.
        numeric = New NumericUpDown With {
            .Location = New Point(120, top - 2),
            .Size = New Size(100, 26),
            .Minimum = 1,
            .Maximum = maximumValue,
            .Value = defaultValue,
            .TextAlign = HorizontalAlignment.Center
        }
        AddHandler numeric.ValueChanged, Sub() _viewModel.UpdateFormState(CInt(nudIntervalColumnCount.Value), CInt(nudInsertColumnCount.Value))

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
        ' The 100 % first column absorbs the spare width, which pushes the two auto-sized buttons
        ' to the right edge.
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
        ' Pushes the spinner values once more so that TryConfirm validates exactly what is on
        ' screen.
        _viewModel.UpdateFormState(CInt(nudIntervalColumnCount.Value), CInt(nudInsertColumnCount.Value))
        Dim validationResult = _viewModel.TryConfirm()
        ' An invalid result shows its warning and returns without touching the workbook.
        If Not validationResult.IsValid Then
            MessageBox.Show(Me, validationResult.ErrorMessage, validationResult.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The insertion, the result message and the selection refresh all run inside one
        ' RunWithoutUndo callback under the feature title.
        AddInExecutionGuard.RunWithoutUndo("批量隔列插列", Sub()
            Dim result = AlternateColumnInsertUseCase.Execute(_excelApp, validationResult.Options)
            ' A blank caption falls back to the generic prompt title.
            MessageBox.Show(Me, result.Message, If(String.IsNullOrWhiteSpace(result.Caption), "提示", result.Caption), MessageBoxButtons.OK, ConvertMessageKindToIcon(result.MessageKind))
            ' Re-reads the selection after execution so the labels match the sheet as it now
            ' stands.
            RefreshSelectionInfo()
        End Sub)
    End Sub

    ''' <summary>
    ''' Maps the use case's message kind to a MessageBox icon, and any kind not listed gets no icon.
    ''' </summary>
    Private Function ConvertMessageKindToIcon(kind As AlternateColumnInsertMessageKind) As MessageBoxIcon
        Select Case kind
            Case AlternateColumnInsertMessageKind.Information
                Return MessageBoxIcon.Information
            Case AlternateColumnInsertMessageKind.Warning
                Return MessageBoxIcon.Warning
            Case AlternateColumnInsertMessageKind.Error
                Return MessageBoxIcon.Error
            Case Else
                Return MessageBoxIcon.None
        End Select
    End Function
End Class
