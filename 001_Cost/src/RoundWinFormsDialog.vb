Imports Cost.零星工具箱.一键round
Imports Cost.零星工具箱.美化表格
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' 一键 Round 对话框：位数和公式模式由 RoundViewModel 保存，确认通过后才引发 OnConfirm，
''' 执行后对话框保持打开。
''' </summary>
Public Class RoundWinFormsDialog

    Private ReadOnly _viewModel As New RoundViewModel()
    Private _excelApp As Excel.Application

    Public Event OnConfirm As EventHandler
    Public Event OnCancelRound As EventHandler

    ''' <summary>
    ''' The options of the last confirm that passed validation.
    ''' </summary>
    Public ReadOnly Property Options As RoundOptions
        Get
            Return _viewModel.ConfirmedOptions
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        ' Saved settings go into the view model first, then its state is copied to the controls,
        ' so both start equal.
        _viewModel.ApplySettings(RoundSettingsStore.Load())
        txtDigits.Text = _viewModel.State.DigitsText
        chkFormulaMode.Checked = _viewModel.State.UseFormulaMode
        RefreshSelectionInfo()
    End Sub

    Public Sub SetExcelApp(app As Excel.Application)
        _excelApp = app
        DialogExcelSelection.FollowSelection(Me, app, AddressOf Excel_SheetSelectionChange)
        RefreshSelectionInfo()
    End Sub

    Private Sub Excel_SheetSelectionChange(sh As Object, target As Excel.Range)
        _viewModel.UpdateSelectionAddress(BeautifyColumnWidthExcelHelper.SafeRangeAddress(target, False))
        If Me.InvokeRequired Then
            Me.BeginInvoke(New MethodInvoker(AddressOf RefreshStateToControls))
        Else
            RefreshStateToControls()
        End If
    End Sub

    Private Sub RefreshSelectionInfo()
        _viewModel.UpdateSelectionAddress(BeautifyColumnWidthExcelHelper.GetSelectionAddress(_excelApp))
        RefreshStateToControls()
    End Sub

    Private Sub RefreshStateToControls()
        lblRangeDisplay.Text = _viewModel.GetSelectionDisplayText()
    End Sub

    Private Sub BtnOK_Click(sender As Object, e As EventArgs)
        ' The control values are pushed into the view model before TryConfirm, because validation
        ' reads the view model, not the controls.
        _viewModel.UpdateFormState(txtDigits.Text, chkFormulaMode.Checked)
        Dim validationResult = _viewModel.TryConfirm()
        ' On failure, a warning is shown and the digits box gets focus. Nothing is saved, no event
        ' is raised, and Options keeps the previously confirmed value.
        If Not validationResult.IsValid Then
            MessageBox.Show(Me, validationResult.ErrorMessage, validationResult.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtDigits.Focus()
            Return
        End If

        ' Settings are saved only after validation and before the event. A handler that throws
        ' therefore does not undo the save.
        RoundSettingsStore.Save(validationResult.Options)
        RaiseEvent OnConfirm(Me, EventArgs.Empty)
    End Sub

    Private Sub BtnCancelRound_Click(sender As Object, e As EventArgs)
        ' Cancelling only raises the event. The dialog neither closes nor changes any state
        ' itself.
        RaiseEvent OnCancelRound(Me, EventArgs.Empty)
    End Sub
End Class
