' Holds the data that describes how overflowing cell text was split into continuation rows, plus
' the outcome of checking row-height settings. Each BeautifyRowHeightSplitRecord describes one
' source cell and where its text continued. A BeautifyRowHeightSplitResult gathers those records
' with sheet-wide counts and a summary line. BeautifyRowHeightValidationResult is built only
' through its Success and Fail factories, so IsValid, FocusField and Options stay consistent. Both
' display-name properties fall back from the short workbook name to the file name taken from the
' full path, then to an empty string.
Imports System.IO

Namespace 零星工具箱.美化表格
''' <summary>
''' 美化行高拆分记录
''' </summary>
Public Class BeautifyRowHeightSplitRecord
    ''' <summary>
    ''' 工作簿完整路径
    ''' </summary>
    Public Property WorkbookFullName As String

    ''' <summary>
    ''' 工作簿名称
    ''' </summary>
    Public Property WorkbookName As String

    ''' <summary>
    ''' 工作表名称
    ''' </summary>
    Public Property WorksheetName As String

    ''' <summary>
    ''' 发生溢出的源单元格地址
    ''' </summary>
    Public Property SourceAddress As String

    ''' <summary>
    ''' 承接内容的目标地址
    ''' </summary>
    Public Property ContinuationAddress As String

    ''' <summary>
    ''' 源单元格行号
    ''' </summary>
    Public Property SourceRowIndex As Integer

    ''' <summary>
    ''' 承接内容所在的行号
    ''' </summary>
    Public Property ContinuationRowIndex As Integer

    ''' <summary>
    ''' 最后一个承接单元格所在行号
    ''' </summary>
    Public Property LastContinuationRowIndex As Integer

    ''' <summary>
    ''' 列号
    ''' </summary>
    Public Property ColumnIndex As Integer

    ''' <summary>
    ''' 原单元格内容字符数
    ''' </summary>
    Public Property SourceCellCount As Integer

    ''' <summary>
    ''' 本次处理导致的行数增加量
    ''' </summary>
    Public Property InsertedRowCount As Integer

    ''' <summary>
    ''' 源单元格内容片段
    ''' </summary>
    Public Property SourceText As String

    ''' <summary>
    ''' 承接内容
    ''' </summary>
    Public Property ContinuationText As String

    ''' <summary>
    ''' 原始是否为公式
    ''' </summary>
    Public Property WasFormula As Boolean

    ''' <summary>
    ''' 工作簿名称（用于显示）
    ''' </summary>
    Public ReadOnly Property WorkbookDisplayName As String
        Get
            ' A non-blank short name wins even when a full path is also set.
            If Not String.IsNullOrWhiteSpace(WorkbookName) Then
                Return WorkbookName
            End If

            If Not String.IsNullOrWhiteSpace(WorkbookFullName) Then
                ' GetFileName can throw on a malformed path; the empty catch turns that into the
                ' final empty-string fallback rather than an error shown in the UI.
                Try
                    Return Path.GetFileName(WorkbookFullName)
                Catch
                End Try
            End If

            Return ""
        End Get
    End Property

    ''' <summary>
    ''' 本次继续填充/承接到的单元格地址
    ''' </summary>
    Public ReadOnly Property DisplayTitle As String
        Get
            ' The cell address is preferred; when it is blank, the row number is used instead,
            ' e.g. ContinuationRowIndex 12 gives "第12行".
            If Not String.IsNullOrWhiteSpace(ContinuationAddress) Then
                Return ContinuationAddress
            End If

            If ContinuationRowIndex > 0 Then
                Return $"第{ContinuationRowIndex}行"
            End If

            ' A row index of zero or less means no continuation position is known, so a dash
            ' placeholder is shown.
            Return "-"
        End Get
    End Property

    ''' <summary>
    ''' The tooltip currently shows the same text as DisplayTitle, so both change together.
    ''' </summary>
    Public Function CreateToolTipText() As String
        Return DisplayTitle
    End Function
End Class

''' <summary>
''' 行高处理结果
''' </summary>
Public Class BeautifyRowHeightSplitResult
    ''' <summary>
    ''' 工作簿完整路径
    ''' </summary>
    Public Property WorkbookFullName As String

    ''' <summary>
    ''' 工作簿名称
    ''' </summary>
    Public Property WorkbookName As String

    ''' <summary>
    ''' 工作表名称
    ''' </summary>
    Public Property WorksheetName As String

    ''' <summary>
    ''' 生成时间
    ''' </summary>
    Public Property GeneratedAt As Date = Date.Now

    ''' <summary>
    ''' 本次参与拆分的单元格数量
    ''' </summary>
    Public Property SplitCellCount As Integer

    ''' <summary>
    ''' 行数变化量
    ''' </summary>
    Public Property InsertedRowCount As Integer

    ''' <summary>
    ''' 公式转换数量
    ''' </summary>
    Public Property FormulaConvertedCount As Integer

    ''' <summary>
    ''' 处理记录
    ''' </summary>
    Public Property Records As New List(Of BeautifyRowHeightSplitRecord)

    ''' <summary>
    ''' 工作簿名称（用于显示）
    ''' </summary>
    Public ReadOnly Property WorkbookDisplayName As String
        Get
            ' Same fallback order as the record's WorkbookDisplayName: short name, then the file
            ' name from the full path, then an empty string.
            If Not String.IsNullOrWhiteSpace(WorkbookName) Then
                Return WorkbookName
            End If

            If Not String.IsNullOrWhiteSpace(WorkbookFullName) Then
                Try
                    Return Path.GetFileName(WorkbookFullName)
                Catch
                End Try
            End If

            Return ""
        End Get
    End Property

    ''' <summary>
    ''' 是否产生了具体记录
    ''' </summary>
    Public ReadOnly Property HasRecords As Boolean
        Get
            ' Records has a public setter and can be set to Nothing, so the null check prevents an
            ' exception here.
            Return Records IsNot Nothing AndAlso Records.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' 用于提示的摘要文本
    ''' </summary>
    Public ReadOnly Property SummaryText As String
        Get
            ' Reports the stored counters as they are, without recounting Records; e.g.
            ' SplitCellCount 3 and InsertedRowCount 5 give "本次处理 3 个溢出单元格，新增 5 行。".
            Return $"本次处理 {SplitCellCount} 个溢出单元格，新增 {InsertedRowCount} 行。"
        End Get
    End Property
End Class

''' <summary>
''' 行高设置校验结果
''' </summary>
Public Class BeautifyRowHeightValidationResult
    Public Property IsValid As Boolean
    Public Property ErrorMessage As String
    Public Property ErrorCaption As String
    ''' <summary>
    ''' Names the input the form should focus; Success sets None.
    ''' </summary>
    Public Property FocusField As BeautifyRowHeightInputField
    Public Property Options As BeautifyRowHeightOptions

    ''' <summary>
    ''' Passing Nothing still yields a non-null Options value, because Clone is called on a new
    ''' default options object instead.
    ''' </summary>
    Public Shared Function Success(options As BeautifyRowHeightOptions) As BeautifyRowHeightValidationResult
        Return New BeautifyRowHeightValidationResult With {
            .IsValid = True,
            .ErrorMessage = "",
            .ErrorCaption = "",
            .FocusField = BeautifyRowHeightInputField.None,
            .Options = If(options, New BeautifyRowHeightOptions()).Clone()
        }
    End Function

    ''' <summary>
    ''' Options is Nothing on failure, so callers must check IsValid before reading it; null message
    ''' and caption become empty strings.
    ''' </summary>
    Public Shared Function Fail(message As String, caption As String, focusField As BeautifyRowHeightInputField) As BeautifyRowHeightValidationResult
        Return New BeautifyRowHeightValidationResult With {
            .IsValid = False,
            .ErrorMessage = If(message, ""),
            .ErrorCaption = If(caption, ""),
            .FocusField = focusField,
            .Options = Nothing
        }
    End Function
End Class
End Namespace
