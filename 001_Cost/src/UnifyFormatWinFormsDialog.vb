Imports Cost.零星工具箱.统一格式
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' 统一格式对话框：各项设置交给 UnifyFormatViewModel 校验，通过后以选项作为事件参数引发 OnConfirm。
''' </summary>
Public Class UnifyFormatWinFormsDialog

    Private ReadOnly _viewModel As New UnifyFormatViewModel()
    Private _excelApp As Excel.Application

    Public Event OnConfirm As EventHandler(Of UnifyFormatOptions)

    Public Sub New()
        InitializeComponent()
        ' State is loaded before the selection is read. The font list is filled before
        ' cmbFontName.Text is set, so the saved name can match an item.
        LoadStateToControls()
        RefreshSelectionInfo()
    End Sub

    Public Sub SetExcelApp(app As Excel.Application)
        _excelApp = app
        DialogExcelSelection.FollowSelection(Me, app, AddressOf Excel_SheetSelectionChange)
        RefreshSelectionInfo()
    End Sub

    Private Sub Excel_SheetSelectionChange(sh As Object, target As Excel.Range)
        _viewModel.UpdateSelection(UnifyFormatUseCase.ReadSelection(target))
        If Me.InvokeRequired Then
            Me.BeginInvoke(New MethodInvoker(AddressOf RefreshStateToControls))
        Else
            RefreshStateToControls()
        End If
    End Sub

    Private Sub RefreshSelectionInfo()
        _viewModel.UpdateSelection(UnifyFormatUseCase.ReadSelection(_excelApp))
        RefreshStateToControls()
    End Sub

    Private Sub RefreshStateToControls()
        lblRangeDisplay.Text = _viewModel.GetSelectionDisplayText()
    End Sub

    Private Sub LoadStateToControls()
        Dim state = _viewModel.State
        cmbFontName.Items.AddRange(_viewModel.AvailableFonts)
        ' One mode value drives all three radio buttons. For any of the three enum values, exactly
        ' one of them is checked.
        rdoSymbolNone.Checked = (state.SymbolMode = SymbolUnifyMode.None)
        rdoSymbolToEnglish.Checked = (state.SymbolMode = SymbolUnifyMode.ToEnglish)
        rdoSymbolToChinese.Checked = (state.SymbolMode = SymbolUnifyMode.ToChinese)
        chkTrimSpaces.Checked = state.TrimSpaces
        chkRemoveAllSpaces.Checked = state.RemoveAllSpaces
        chkCleanLineBreaks.Checked = state.CleanLineBreaks
        chkUnifyDigits.Checked = state.UnifyDigitsToEnglish
        chkKeepDecimalPlaces.Checked = state.KeepDecimalPlaces
        ' Decimal places, font size and header row count stay as text, so the view model checks
        ' them on confirm.
        txtDecimalPlaces.Text = state.DecimalPlacesText
        chkUnifyFont.Checked = state.UnifyFont
        cmbFontName.Text = state.FontName
        chkUnifyFontSize.Checked = state.UnifyFontSize
        txtFontSize.Text = state.FontSizeText
        chkSmartAlignment.Checked = state.SmartAlignment
        txtHeaderRowCount.Text = state.HeaderRowCountText
    End Sub

    Private Sub BtnOK_Click(sender As Object, e As EventArgs)
        ' The mode falls back to None unless one of the other two radio buttons is checked.
        Dim symbolMode = SymbolUnifyMode.None
        If rdoSymbolToEnglish.Checked Then symbolMode = SymbolUnifyMode.ToEnglish
        If rdoSymbolToChinese.Checked Then symbolMode = SymbolUnifyMode.ToChinese
        ' Every control is copied into the view model in one call. TryConfirm validates that
        ' state, not the controls.
        _viewModel.UpdateFormState(symbolMode,
                                   chkTrimSpaces.Checked,
                                   chkRemoveAllSpaces.Checked,
                                   chkCleanLineBreaks.Checked,
                                   chkUnifyDigits.Checked,
                                   chkKeepDecimalPlaces.Checked,
                                   txtDecimalPlaces.Text,
                                   chkUnifyFont.Checked,
                                   cmbFontName.Text,
                                   chkUnifyFontSize.Checked,
                                   txtFontSize.Text,
                                   chkSmartAlignment.Checked,
                                   txtHeaderRowCount.Text)
        Dim validationResult = _viewModel.TryConfirm()
        ' On failure, only a warning is shown. The entered values stay in the form, and no event
        ' is raised.
        If Not validationResult.IsValid Then
            MessageBox.Show(Me, validationResult.ErrorMessage, validationResult.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The validated options travel as the event argument. Unlike the Round dialog, nothing is
        ' persisted here.
        RaiseEvent OnConfirm(Me, validationResult.Options)
        ' The selection is re-read after the handlers run, so the label reflects any selection
        ' change they made.
        RefreshSelectionInfo()
    End Sub
End Class
