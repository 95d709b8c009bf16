' Carries the engine's output: generated rows appended group by group, and counts that Generate
' sets after all groups are done.
Namespace 零星工具箱.随机数报价

''' <summary>
''' 受约束生成器输出的最终随机报价结果，包含行级价格与统计指标。
''' </summary>
Public Class RandomQuoteGenerationResult
    Public Property Rows As New List(Of RandomQuoteGeneratedRow)
    Public Property SourceRowCount As Integer
    Public Property GeneratedRowCount As Integer
    Public Property CorrectedRowCount As Integer
    Public Property SkippedRowCount As Integer
End Class

Public Class RandomQuoteGeneratedRow
    Public Property RowIndex As Integer
    Public Property MainUnitPrice As Decimal
    Public Property SubUnitPrice As Decimal
    Public Property SubTotalPrice As Decimal
    ''' <summary>
    ''' Drawn factor for untouched draft rows; sub over main price once a row is changed or built by
    ''' the fallback.
    ''' </summary>
    Public Property RandomFactor As Decimal
    Public Property WasCorrected As Boolean
End Class

End Namespace
