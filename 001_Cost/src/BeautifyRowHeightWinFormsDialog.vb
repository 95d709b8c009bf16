Imports Cost.零星工具箱.美化表格
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' 增加行高对话框：增量、起始行和溢出处理由 BeautifyRowHeightViewModel 校验，
''' 通过后模块从 Options 读取确认的选项。
''' </summary>
Public Class BeautifyRowHeightWinFormsDialog

    ''' <summary>
    ''' Holds the text entries, the selection address and the confirmed options that Options
    ''' returns.
    ''' </summary>
    Private ReadOnly _viewModel As New BeautifyRowHeightViewModel()
    Private _excelApp As Excel.Application

    Public Event OnConfirm As EventHandler

    Public ReadOnly Property Options As BeautifyRowHeightOptions
        Get
            Return _viewModel.ConfirmedOptions
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        ' The controls start from the view model's default text and check state.
        txtIncrement.Text = _viewModel.State.IncrementText
        txtStartRow.Text = _viewModel.State.StartRowText
        chkHandleOverflow.Checked = _viewModel.State.HandleOverflow
        RefreshSelectionInfo()
    End Sub

    Public Sub SetExcelApp(app As Excel.Application)
        _excelApp = app
        DialogExcelSelection.FollowSelection(Me, app, AddressOf Excel_SheetSelectionChange)
        RefreshSelectionInfo()
    End Sub

    Private Sub Excel_SheetSelectionChange(sh As Object, target As Excel.Range)
        ' The address is read on whatever thread raised the event; only the label update is moved
        ' to the UI thread.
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
        ' Raw text goes to the view model; parsing and range checks happen in TryConfirm.
        _viewModel.UpdateFormState(txtIncrement.Text, txtStartRow.Text, chkHandleOverflow.Checked)
        Dim validationResult = _viewModel.TryConfirm()
        If Not validationResult.IsValid Then
            MessageBox.Show(Me, validationResult.ErrorMessage, validationResult.ErrorCaption, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' Only StartRow sends focus to the start-row box; every other FocusField value focuses
            ' the increment box.
            If validationResult.FocusField = BeautifyRowHeightInputField.StartRow Then txtStartRow.Focus() Else txtIncrement.Focus()
            Return
        End If

        RaiseEvent OnConfirm(Me, EventArgs.Empty)
        ' OnConfirm handlers run synchronously, so the label is re-read after they finish and
        ' shows the selection as it stands then.
        RefreshSelectionInfo()
    End Sub
End Class
