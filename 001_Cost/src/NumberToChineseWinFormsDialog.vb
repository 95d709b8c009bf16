Imports Cost.零星工具箱.小写转大写
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' 小写转大写对话框：显示选中单元格的数值，转换结果由模块通过 SetConvertedText 写回，
''' 插入时模块读取 ConvertedText。
''' </summary>
Public Class NumberToChineseWinFormsDialog

    ''' <summary>
    ''' The view model holds the selection and the converted text. The dialog only copies that state
    ''' into labels.
    ''' </summary>
    Private ReadOnly _viewModel As New NumberToChineseViewModel()
    Private _excelApp As Excel.Application

    Public Event OnConvert As EventHandler
    Public Event OnInsert As EventHandler

    Public ReadOnly Property ConvertedText As String
        Get
            Return _viewModel.State.ConvertedText
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        ' This runs before SetExcelApp, so _excelApp is still Nothing, and ReadSelection receives
        ' Nothing.
        RefreshSelectionInfo()
    End Sub

    Public Sub SetExcelApp(app As Excel.Application)
        _excelApp = app
        DialogExcelSelection.FollowSelection(Me, app, AddressOf Excel_SheetSelectionChange)
        RefreshSelectionInfo()
    End Sub

    Public Sub SetConvertedText(text As String)
        _viewModel.UpdateConvertedText(text)
        ' The text box shows the view-model state rather than the argument. It therefore matches
        ' what ConvertedText returns.
        txtConverted.Text = _viewModel.State.ConvertedText
    End Sub

    Private Sub Excel_SheetSelectionChange(sh As Object, target As Excel.Range)
        ' The selection is read on the calling thread. Only the control updates are marshalled
        ' through BeginInvoke when the event arrives off the UI thread.
        _viewModel.UpdateSelection(NumberToChineseUseCase.ReadSelection(target))
        If Me.InvokeRequired Then
            Me.BeginInvoke(New MethodInvoker(AddressOf RefreshStateToControls))
        Else
            RefreshStateToControls()
        End If
    End Sub

    Private Sub RefreshSelectionInfo()
        _viewModel.UpdateSelection(NumberToChineseUseCase.ReadSelection(_excelApp))
        RefreshStateToControls()
    End Sub

    Private Sub RefreshStateToControls()
        lblRangeDisplay.Text = _viewModel.GetSelectionDisplayText()
        lblSourceValue.Text = _viewModel.GetSourceValueDisplayText()
    End Sub

    Private Sub BtnConvert_Click(sender As Object, e As EventArgs)
        ' No conversion happens here. Subscribers do the work and hand the text back through
        ' SetConvertedText.
        RaiseEvent OnConvert(Me, EventArgs.Empty)
    End Sub

    Private Sub BtnInsert_Click(sender As Object, e As EventArgs)
        RaiseEvent OnInsert(Me, EventArgs.Empty)
    End Sub
End Class
