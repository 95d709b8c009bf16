' Defines the data shapes for comparing two worksheets. CompareResultData carries the summary
' counts and a list of CompareNavEntry items for navigation. The Friend classes hold internal
' working state: row and column alignment records, comparison options, and price-compare row
' records. PriceCompareContext ties a live Excel worksheet to the two-dimensional array read from
' it. The workbook and sheet item classes supply display text through ToString.
' WorksheetLogicalComparisonView wraps a data array together with continuation-row bookkeeping.
Imports System.Drawing

Namespace 工作表工具.工作表对比
    ''' <summary>
    ''' 工作表对比结果数据
    ''' </summary>
    Public Class CompareResultData
        ''' <summary>旧工作表名称</summary>
        Public Property OldSheetName As String = ""
        ''' <summary>新工作表名称</summary>
        Public Property NewSheetName As String = ""
        ''' <summary>对比时间</summary>
        Public Property CompareTime As String = ""
        ''' <summary>新增行数</summary>
        Public Property AddedRows As Integer = 0
        ''' <summary>删除行数</summary>
        Public Property DeletedRows As Integer = 0
        ''' <summary>修改行数</summary>
        Public Property ModifiedRows As Integer = 0
        ''' <summary>移动行数</summary>
        Public Property MovedRows As Integer = 0
        ''' <summary>修改单元格数</summary>
        Public Property ModifiedCells As Integer = 0
        ''' <summary>新增列数</summary>
        Public Property AddedCols As Integer = 0
        ''' <summary>删除列数</summary>
        Public Property DeletedCols As Integer = 0
        ''' <summary>差异总数</summary>
        Public Property TotalDiffs As Integer = 0
        ''' <summary>差异导航条目列表</summary>
        Public Property DiffEntries As New List(Of CompareNavEntry)
        ''' <summary>对比结果工作表名称</summary>
        Public Property ResultSheetName As String = ""
    End Class

    ''' <summary>
    ''' 导航条目
    ''' </summary>
    Public Class CompareNavEntry
        ''' <summary>单元格地址 (如 A1)</summary>
        Public Property CellAddress As String = ""
        ''' <summary>差异描述</summary>
        Public Property Description As String = ""
        ''' <summary>标记颜色</summary>
        Public Property EntryColor As Color = Color.White
        ''' <summary>差异类别（变更类型名称）</summary>
        Public Property Category As String = ""
    End Class

    ''' <summary>
    ''' 行对齐结果（内部使用）
    ''' </summary>
    Friend Class AlignedRow
        ''' <summary>旧表行索引 (0-based, -1 表示无)</summary>
        Public Property OldRowIndex As Integer = -1
        ''' <summary>新表行索引 (0-based, -1 表示无)</summary>
        Public Property NewRowIndex As Integer = -1
        ''' <summary>行变更类型</summary>
        Public Property RowType As RowChangeType = RowChangeType.Matched
        ''' <summary>是否为调序行</summary>
        Public Property IsReordered As Boolean = False
    End Class

    ''' <summary>
    ''' 列对齐结果（内部使用）
    ''' </summary>
    Friend Class AlignedCol
        ''' <summary>旧表列索引 (0-based, -1 表示无)</summary>
        Public Property OldColIndex As Integer = -1
        ''' <summary>新表列索引 (0-based, -1 表示无)</summary>
        Public Property NewColIndex As Integer = -1
        ''' <summary>列变更类型</summary>
        Public Property ColType As ColChangeType = ColChangeType.Matched
    End Class

    ''' <summary>
    ''' 对比选项
    ''' </summary>
    Friend Class CompareOptions
        ''' <summary>忽略前后空格</summary>
        Public Property IgnoreTrimSpaces As Boolean = False
        ''' <summary>忽略大小写</summary>
        Public Property IgnoreCase As Boolean = False
        ''' <summary>忽略数字精度差异</summary>
        Public Property IgnoreNumPrecision As Boolean = False
        ''' <summary>忽略空白行/列</summary>
        Public Property IgnoreEmptyRows As Boolean = False
        ''' <summary>智能结构比对</summary>
        Public Property SmartStructureCompare As Boolean = True
        ''' <summary>实际生效的智能结构比对</summary>
        Friend Property EffectiveSmartStructureCompare As Boolean = False
        ''' <summary>工作表对比模式</summary>
        Public Property CompareMode As WorksheetCompareMode = WorksheetCompareMode.ContentCompare
        ''' <summary>价格对比使用的关键列索引（旧表，0-based）</summary>
        Public Property KeyColumnIndex As Integer = 0
        ''' <summary>价格对比使用的价格列索引（旧表，0-based）</summary>
        Public Property OldPriceColumnIndex As Integer = 0
        ''' <summary>价格对比使用的价格列索引（新表，0-based）</summary>
        Public Property NewPriceColumnIndex As Integer = 0
        ''' <summary>旧表选中区域：数据起始列索引（0-based）</summary>
        Public Property OldStartCol As Integer = 0
        ''' <summary>旧表选中区域：数据结束列索引（0-based）</summary>
        Public Property OldEndCol As Integer = 0
        ''' <summary>旧表选中区域：标题行索引（0-based）</summary>
        Public Property OldHeaderRow As Integer = 0
        ''' <summary>新表选中区域：数据起始列索引（0-based）</summary>
        Public Property NewStartCol As Integer = 0
        ''' <summary>新表选中区域：数据结束列索引（0-based）</summary>
        Public Property NewEndCol As Integer = 0
        ''' <summary>新表选中区域：标题行索引（0-based）</summary>
        Public Property NewHeaderRow As Integer = 0
        ''' <summary>表格对比前自动清除空列</summary>
        Public Property DeleteEmptyColumnsBeforeCompare As Boolean = True
        ''' <summary>表格对比前弹性行解合并</summary>
        Public Property UnmergeMergedRowsBeforeCompare As Boolean = True
    End Class

    ''' <summary>
    ''' One price difference found in price-compare mode. Category defaults to "modified", so an
    ''' entry built without setting it is treated as a change. Both prices and the delta are kept as
    ''' display text rather than numbers, so any arithmetic on them must parse these strings first.
    ''' </summary>
    Friend Class PriceCompareDiffEntry
        Public Property Category As String = "modified"
        Public Property KeyDisplay As String = ""
        Public Property OldPrice As String = ""
        Public Property NewPrice As String = ""
        Public Property DeltaText As String = ""
        Public Property NewSheetCellAddress As String = ""
        Public Property Description As String = ""
    End Class

    ''' <summary>
    ''' Per-row outcome of a price comparison. Category defaults to "same", unlike
    ''' PriceCompareDiffEntry, so an unset row reads as unchanged. NewSheetRowNumber stays 0 until
    ''' it is assigned, and 0 cannot be a valid Excel row number.
    ''' </summary>
    Friend Class PriceCompareRowResult
        Public Property Category As String = "same"
        Public Property KeyDisplay As String = ""
        Public Property OldPrice As String = ""
        Public Property NewPrice As String = ""
        Public Property DeltaText As String = ""
        Public Property NewSheetCellAddress As String = ""
        Public Property NewSheetRowNumber As Integer = 0
    End Class

    ''' <summary>
    ''' Everything about one side of a price comparison in a single object: the interop worksheet,
    ''' the header row, the selected column span, the data bounds and the cached cell values. Row
    ''' and column positions are Long, while counts and relative indexes are Integer, so code that
    ''' moves values between them needs explicit conversions.
    ''' </summary>
    Friend Class PriceCompareContext
        Public Property Worksheet As Microsoft.Office.Interop.Excel.Worksheet
        Public Property HeaderRow As Long
        Public Property SelectedStartCol As Long
        Public Property SelectedEndCol As Long
        Public Property DataFirstCol As Long
        Public Property DataLastCol As Long
        Public Property DataLastRow As Long
        Public Property RowCount As Integer
        Public Property ColCount As Integer
        Public Property PriceColAbsolute As Integer
        Public Property RelativePriceCol As Integer
        ''' <summary>
        ''' Starts as an empty list rather than Nothing, so key-column indexes can be added without
        ''' a null check.
        ''' </summary>
        Public Property RelativeKeyCols As New List(Of Integer)
        ''' <summary>
        ''' Holds the cell values read for this side. It stays Nothing until it is assigned.
        ''' </summary>
        Public Property Data As Object(,)
    End Class

    ''' <summary>
    ''' Entry for a workbook picker. It describes either an open workbook or, when IsExternal is
    ''' set, a file whose sheet names are listed separately.
    ''' </summary>
    Friend Class WorksheetCompareWorkbookItem
        Public Property DisplayName As String
        Public Property FullName As String
        Public Property IsExternal As Boolean = False
        ''' <summary>
        ''' Stays Nothing unless it is filled, so readers must test for Nothing before enumerating
        ''' it, even when IsExternal is True.
        ''' </summary>
        Public Property ExternalSheetNames As List(Of String) = Nothing

        ''' <summary>
        ''' Builds the label from the trimmed display name plus the folder of FullName. For example,
        ''' DisplayName " Book1.xlsx " with FullName "D:\work\Book1.xlsx" gives "Book1.xlsx
        ''' [D:\work]".
        ''' </summary>
        Public Overrides Function ToString() As String
            ' If() turns a Nothing DisplayName into an empty string, so Trim cannot throw.
            Dim trimmedName = If(DisplayName, "").Trim()
            If String.IsNullOrWhiteSpace(FullName) Then
                Return trimmedName
            End If

            ' Path.GetDirectoryName can throw on malformed paths. Any such failure falls back to
            ' the bare name, so the label is still produced.
            Try
                Dim directoryName = IO.Path.GetDirectoryName(FullName)
                ' A root path has no parent folder, so only the name is shown instead of an empty
                ' pair of brackets.
                If String.IsNullOrWhiteSpace(directoryName) Then
                    Return trimmedName
                End If
                Return String.Format("{0}  [{1}]", trimmedName, directoryName)
            Catch
                Return trimmedName
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Sheet entry for a picker. It displays the sheet name exactly as stored.
    ''' </summary>
    Friend Class WorksheetCompareSheetItem
        Public Property Name As String

        Public Overrides Function ToString() As String
            ' Returns Nothing when Name was never set.
            Return Name
        End Function
    End Class

    ''' <summary>
    ''' Pairs a data array with the rows marked as continuations and with a map from each
    ''' continuation row to its parent row. The class is NotInheritable, so it cannot be extended.
    ''' </summary>
    Friend NotInheritable Class WorksheetLogicalComparisonView
        Public Property Data As Object(,)
        ''' <summary>
        ''' The property is ReadOnly, so the set itself cannot be replaced, but rows can still be
        ''' added to it and removed from it.
        ''' </summary>
        Public ReadOnly Property ContinuationRows As New HashSet(Of Integer)
        ''' <summary>
        ''' Keys are continuation row indexes and values are their parent row indexes. Like
        ''' ContinuationRows, the dictionary is created once and then filled in place.
        ''' </summary>
        Public ReadOnly Property ContinuationParentRows As New Dictionary(Of Integer, Integer)

        ''' <summary>
        ''' Assigning an array copies only the reference, so later writes through either the
        ''' caller's array or Data are visible through both.
        ''' </summary>
        Public Sub New(data As Object(,))
            Me.Data = data
        End Sub
    End Class
End Namespace
