Imports Cost.零星工具箱.清单排序
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' 清单排序对话框：显示当前选区，每次确认都引发 OnConfirm，对话框保持打开。
''' </summary>
Public Class BillSortWinFormsDialog

    Private ReadOnly _viewModel As New BillSortViewModel()
    Private _excelApp As Excel.Application

    Public Event OnConfirm As EventHandler

    Public Sub New()
        InitializeComponent()
        RefreshSelectionInfo()
    End Sub

    Public Sub SetExcelApp(app As Excel.Application)
        _excelApp = app
        DialogExcelSelection.FollowSelection(Me, app, AddressOf Excel_SheetSelectionChange)
        RefreshSelectionInfo()
    End Sub

    Private Sub Excel_SheetSelectionChange(sh As Object, target As Excel.Range)
        ' The selection is read on whatever thread raised the event; only the label update goes to
        ' the UI thread.
        _viewModel.UpdateSelection(BillSortUseCase.ReadSelection(target))
        If Me.InvokeRequired Then
            Me.BeginInvoke(New MethodInvoker(AddressOf RefreshStateToControls))
        Else
            RefreshStateToControls()
        End If
    End Sub

    Private Sub RefreshSelectionInfo()
        _viewModel.UpdateSelection(BillSortUseCase.ReadSelection(_excelApp))
        RefreshStateToControls()
    End Sub

    Private Sub RefreshStateToControls()
        lblRangeDisplay.Text = _viewModel.GetSelectionDisplayText()
    End Sub

    Private Sub BtnOK_Click(sender As Object, e As EventArgs)
        ' There is no validation: each click raises OnConfirm, and the label is re-read after the
        ' synchronous handlers return.
        RaiseEvent OnConfirm(Me, EventArgs.Empty)
        RefreshSelectionInfo()
    End Sub
End Class
