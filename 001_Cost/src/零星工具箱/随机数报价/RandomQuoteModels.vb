' Plain data holders for the random-quote feature, with no behavior of their own. A column mapping
' says where each field sits in a sheet. Source rows carry values read from it, and generated rows
' and a result summary carry the produced prices and counts. The preview classes describe a
' workbook's sheets, sizes and cells down to per-cell style. Collection properties start as empty
' lists, so a new instance never holds Nothing there.
Namespace 零星工具箱.随机数报价
Public Class RandomQuoteColumnMapping
    ''' <summary>
    ''' Defaults to 1, so a mapping created without setting it treats the first row as the header,
    ''' while the column indices default to 0.
    ''' </summary>
    Public Property HeaderRowIndex As Integer = 1
    Public Property ProjectNameColumnIndex As Integer
    Public Property FeatureColumnIndex As Integer
    Public Property UnitColumnIndex As Integer
    Public Property QuantityColumnIndex As Integer
    Public Property MainUnitPriceColumnIndex As Integer
    Public Property MainTotalPriceColumnIndex As Integer
    Public Property SubUnitPriceColumnIndex As Integer
    Public Property SubTotalPriceColumnIndex As Integer
End Class

Public Class RandomQuoteSourceRow
    Public Property RowIndex As Integer
    Public Property ProjectName As String
    Public Property FeatureDescription As String
    Public Property Unit As String
    Public Property Quantity As Decimal
    Public Property MainUnitPrice As Decimal
    Public Property MainTotalPrice As Decimal
    Public Property SameItemKey As String
    Public Property GroupKey As String
    Public Property SpecScore As Decimal
End Class

Public Class RandomQuoteGeneratedRow
    Public Property RowIndex As Integer
    Public Property MainUnitPrice As Decimal
    Public Property SubUnitPrice As Decimal
    Public Property SubTotalPrice As Decimal
    Public Property RandomFactor As Decimal
    Public Property WasCorrected As Boolean
End Class

Public Class RandomQuoteGenerationResult
    Public Property Rows As New List(Of RandomQuoteGeneratedRow)()
    Public Property SourceRowCount As Integer
    ''' <summary>
    ''' The counts are stored values, not computed from Rows, so they reflect only what the producer
    ''' assigns.
    ''' </summary>
    Public Property GeneratedRowCount As Integer
    Public Property CorrectedRowCount As Integer
    Public Property SkippedRowCount As Integer
End Class

Public Class RandomQuoteWorkbookPreview
    Public Property FilePath As String
    Public Property WorkbookName As String
    Public Property LoadedAt As DateTime
    Public Property Sheets As New List(Of RandomQuoteSheetPreview)()
End Class

Public Class RandomQuoteSheetPreview
    Public Property Name As String
    Public Property OriginalRowCount As Integer
    Public Property OriginalColumnCount As Integer
    Public Property PreviewRowCount As Integer
    Public Property PreviewColumnCount As Integer
    ''' <summary>
    ''' Original and preview sizes are stored separately, and the truncation flags are set on their
    ''' own rather than computed here.
    ''' </summary>
    Public Property IsRowTruncated As Boolean
    Public Property IsColumnTruncated As Boolean
    Public Property IsLoaded As Boolean
    Public Property IsImported As Boolean
    Public Property ImportStartRowIndex As Integer
    Public Property ColumnWidths As New List(Of Double)()
    Public Property RowHeights As New List(Of Double)()
    Public Property Cells As New List(Of RandomQuoteCellPreview)()
End Class

Public Class RandomQuoteCellPreview
    Public Property RowIndex As Integer
    Public Property ColumnIndex As Integer
    ''' <summary>
    ''' Spans default to 1, so a cell covers only its own row and column unless larger values are
    ''' assigned.
    ''' </summary>
    Public Property RowSpan As Integer = 1
    Public Property ColumnSpan As Integer = 1
    Public Property Text As String
    ''' <summary>
    ''' Unlike the list properties, Style is not created by default and may be Nothing.
    ''' </summary>
    Public Property Style As RandomQuoteCellStyle
End Class

Public Class RandomQuoteCellStyle
    ''' <summary>
    ''' Colors, alignments and borders are free-form strings with no format enforced here.
    ''' </summary>
    Public Property BackgroundColor As String
    Public Property ForeColor As String
    Public Property FontName As String
    Public Property FontSize As Double
    Public Property Bold As Boolean
    Public Property Italic As Boolean
    Public Property Underline As Boolean
    Public Property HorizontalAlignment As String
    Public Property VerticalAlignment As String
    Public Property WrapText As Boolean
    Public Property BorderTop As String
    Public Property BorderRight As String
    Public Property BorderBottom As String
    Public Property BorderLeft As String
End Class
End Namespace
