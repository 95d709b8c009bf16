' Plain data classes carry the loss-rate sections, their rows, and the results of template import
' and cell writing. The view model holds the Excel application and a cached section list loaded
' from MaterialLossRateCatalog, and it reloads that list after each template import. It passes
' export and selection writing on to the template service and the writer. The module keeps one
' dialog at a time: Execute brings an open dialog to the front, or builds a view model from the
' add-in's Excel application and shows a new modeless dialog.
Namespace SELREREN.主材损耗率表
Public Class MaterialLossRateRow
    Public Property ProjectName As String
    Public Property UnitName As String
    Public Property RateText As String
    Public Property Remark As String
End Class

Public Class MaterialLossRateSection
    Public Property Title As String
    Public Property Rows As List(Of MaterialLossRateRow)

    ''' <summary>
    ''' Starts each section with an empty list, so a new section can be counted by GetSummaryText
    ''' without a null check.
    ''' </summary>
    Public Sub New()
        Rows = New List(Of MaterialLossRateRow)()
    End Sub
End Class

Public Class MaterialLossRateTemplateImportResult
    Public Property SectionCount As Integer
    Public Property RowCount As Integer
End Class

Public Class MaterialLossRateWriteResult
    Public Property SuccessCount As Integer
    Public Property ErrorMessage As String
End Class

Public Class MaterialLossRateViewModel
    Private ReadOnly _excelApp As Microsoft.Office.Interop.Excel.Application
    Private _sections As List(Of MaterialLossRateSection)

    Public Sub New(app As Microsoft.Office.Interop.Excel.Application)
        _excelApp = app
        RefreshSections()
    End Sub

    Public ReadOnly Property Sections As List(Of MaterialLossRateSection)
        Get
            ' Falls back to an empty list when the catalog returned Nothing, so the summary reads
            ' 0 sections and 0 rules instead of failing. The fallback is never stored.
            Return If(_sections, New List(Of MaterialLossRateSection))
        End Get
    End Property

    Public Sub RefreshSections()
        _sections = MaterialLossRateCatalog.GetSections()
    End Sub

    Public Function GetSummaryText() As String
        Dim allSections = Sections
        ' Adds up the rows of every section. For example, sections with 3 and 5 rows give "共 2 个分区
        ' / 8 条规则".
        Dim totalRows = allSections.Sum(Function(section) section.Rows.Count)

        Return "共 " & allSections.Count.ToString() & " 个分区 / " & totalRows.ToString() & " 条规则，导入模板会覆盖当前自定义内容。"
    End Function

    Public Sub ExportTemplate(savePath As String)
        MaterialLossRateTemplateService.ExportTemplate(savePath)
    End Sub

    Public Function ImportTemplate(filePath As String) As MaterialLossRateTemplateImportResult
        Dim result = MaterialLossRateTemplateService.ImportTemplate(filePath)
        ' Reloads after importing so that Sections and the summary show the imported content
        ' rather than the stale cache.
        RefreshSections()
        Return result
    End Function

    Public Function ApplySelection(tagValue As String) As MaterialLossRateWriteResult
        Return MaterialLossRateWriter.ApplySelection(_excelApp, tagValue)
    End Function

End Class

Public Class MaterialLossRateModule
    ''' <summary>
    ''' The single open dialog shared by every Execute call. It is Nothing when no dialog is open.
    ''' </summary>
    Private Shared _currentDialog As MaterialLossRateWinFormsDialog

    Public Shared Sub Execute()
        Try
            If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                _currentDialog.Activate()
                Return
            End If

            Dim app = Globals.ThisAddIn.Application
            Dim viewModel As New MaterialLossRateViewModel(app)

            _currentDialog = New MaterialLossRateWinFormsDialog(viewModel)
            ' Clearing the reference on close makes the next Execute build a fresh dialog and view
            ' model.
            AddHandler _currentDialog.FormClosed, Sub(sender, e) _currentDialog = Nothing
            _currentDialog.Show()
        Catch ex As Exception
            ' Any failure while creating or showing the dialog is reported in a message box
            ' instead of being passed to the caller.
            MessageBox.Show("操作失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
End Namespace
