Imports Cost.零星工具箱.序号自动排序
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' 序号自动排序对话框：列选项来自当前选区的表头，校验由 AutoSequenceSortViewModel.TryConfirm 完成，
''' 通过后模块读取三个列号。
''' </summary>
Public Class AutoSequenceSortWinFormsDialog

    ''' <summary>
    ''' The view model holds the column options, the current choices and the confirmed options that
    ''' the three read-only properties below return.
    ''' </summary>
    Private ReadOnly _viewModel As New AutoSequenceSortViewModel()
    Private _excelApp As Excel.Application

    Public Event OnConfirm As EventHandler

    ''' <summary>
    ''' Reads from the view model's confirmed options, not from the combo boxes currently on screen.
    ''' </summary>
    Public ReadOnly Property SequenceColumnIndex As Integer
        Get
            Return _viewModel.ConfirmedOptions.SequenceColumnIndex
        End Get
    End Property

    Public ReadOnly Property ProjectNameColumnIndex As Integer
        Get
            Return _viewModel.ConfirmedOptions.ProjectNameColumnIndex
        End Get
    End Property

    Public ReadOnly Property ProjectFeatureColumnIndex As Integer
        Get
            Return _viewModel.ConfirmedOptions.ProjectFeatureColumnIndex
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        ' _excelApp is still Nothing at this point; SetExcelApp refreshes again once the
        ' application is known.
        RefreshSelectionInfo()
    End Sub

    Public Sub SetExcelApp(app As Excel.Application)
        _excelApp = app
        ' Excel_SheetSelectionChange is handed to DialogExcelSelection.FollowSelection together
        ' with the dialog, and the label and combos are then filled for the current selection.
        DialogExcelSelection.FollowSelection(Me, app, AddressOf Excel_SheetSelectionChange)
        RefreshSelectionInfo()
    End Sub

    Private Sub Excel_SheetSelectionChange(sh As Object, target As Excel.Range)
        ' The selection is read on whatever thread raised the event; only the control updates are
        ' moved to the UI thread, with the info captured in the lambda.
        Dim info = AutoSequenceSortUseCase.ReadSelection(target)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New MethodInvoker(Sub() ApplySelection(info)))
        Else
            ApplySelection(info)
        End If
    End Sub

    Private Sub RefreshSelectionInfo()
        ApplySelection(AutoSequenceSortUseCase.ReadSelection(_excelApp))
    End Sub

    ''' <summary>
    ''' The combo boxes are rebuilt from the view model, which keeps earlier choices that the new
    ''' selection still offers.
    ''' </summary>
    Private Sub ApplySelection(info As AutoSequenceSortSelectionInfo)
        ' Must come first: the combo fills below read ColumnOptions and the selected indices from
        ' State as updated here.
        _viewModel.UpdateSelection(info)
        lblRangeDisplay.Text = _viewModel.GetSelectionDisplayText()
        FillColumnCombo(cmbSequenceColumn, False, _viewModel.State.SelectedSequenceColumnIndex)
        FillColumnCombo(cmbProjectNameColumn, True, _viewModel.State.SelectedProjectNameColumnIndex)
        FillColumnCombo(cmbProjectFeatureColumn, True, _viewModel.State.SelectedProjectFeatureColumnIndex)
    End Sub

    Private Sub FillColumnCombo(combo As ComboBox, allowNone As Boolean, selectedColumnIndex As Integer)
        combo.Items.Clear()
        ' Optional columns get a "(不选择)" entry with ColumnIndex 0, the same value
        ' GetSelectedColumnIndex returns when nothing is selected; the sequence column has no such
        ' entry.
        If allowNone Then combo.Items.Add(New AutoSequenceSortColumnOption With {.ColumnIndex = 0, .DisplayText = "(不选择)"})
        For Each [option] In _viewModel.State.ColumnOptions
            combo.Items.Add([option])
        Next
        ' Items.Clear has reset SelectedIndex to -1, so if no item carries selectedColumnIndex the
        ' combo is left empty; the loop does not stop early, so a later equal index would win.
        For i = 0 To combo.Items.Count - 1
            If DirectCast(combo.Items(i), AutoSequenceSortColumnOption).ColumnIndex = selectedColumnIndex Then combo.SelectedIndex = i
        Next
    End Sub

    Private Shared Function GetSelectedColumnIndex(combo As ComboBox) As Integer
        Dim [option] = TryCast(combo.SelectedItem, AutoSequenceSortColumnOption)
        Return If([option] Is Nothing, 0, [option].ColumnIndex)
    End Function

    Private Sub BtnOK_Click(sender As Object, e As EventArgs)
        ' StartRowIndex is passed back from State unchanged; only the three column choices come
        ' from the form.
        _viewModel.UpdateFormState(GetSelectedColumnIndex(cmbSequenceColumn),
                                   GetSelectedColumnIndex(cmbProjectNameColumn),
                                   GetSelectedColumnIndex(cmbProjectFeatureColumn),
                                   _viewModel.State.StartRowIndex)
        Dim validationResult = _viewModel.TryConfirm()
        If Not validationResult.IsValid Then
            MessageBox.Show(Me, validationResult.ErrorMessage, validationResult.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Raised only after validation passes; handlers then read the three column properties.
        RaiseEvent OnConfirm(Me, EventArgs.Empty)
    End Sub
End Class
