Namespace 零星工具箱.美化表格
''' <summary>
''' 美化列宽选项
''' </summary>
Public Class BeautifyColumnWidthOptions
    ''' <summary>
    ''' 页面方向
    ''' </summary>
    Public Property OrientationMode As BeautifyColumnWidthOrientationMode = BeautifyColumnWidthOrientationMode.Portrait

    ''' <summary>
    ''' 页边距档位
    ''' </summary>
    Public Property MarginMode As BeautifyColumnWidthMarginMode = BeautifyColumnWidthMarginMode.Normal

    ''' <summary>
    ''' 是否使用自定义边距
    ''' </summary>
    Public Property UseCustomMargins As Boolean = False

    ''' <summary>
    ''' 自定义左边距（厘米）
    ''' </summary>
    Public Property LeftMarginCm As Double = 0.0R

    ''' <summary>
    ''' 自定义右边距（厘米）
    ''' </summary>
    Public Property RightMarginCm As Double = 0.0R

    ''' <summary>
    ''' 自定义上边距（厘米）
    ''' </summary>
    Public Property TopMarginCm As Double = 0.0R

    ''' <summary>
    ''' 自定义下边距（厘米）
    ''' </summary>
    Public Property BottomMarginCm As Double = 0.0R

    ''' <summary>
    ''' 自定义页眉边距（厘米）
    ''' </summary>
    Public Property HeaderMarginCm As Double = 0.0R

    ''' <summary>
    ''' 自定义页脚边距（厘米）
    ''' </summary>
    Public Property FooterMarginCm As Double = 0.0R

    ''' <summary>
    ''' 最低可读字号
    ''' </summary>
    Public Property MinimumReadableFontSize As Double = 8.0R

    ''' <summary>
    ''' 字体缩小询问回调
    ''' </summary>
    Public Property FontSizeReductionPrompt As Func(Of BeautifyColumnWidthFontReductionPromptContext, Boolean)

    ''' <summary>
    ''' 克隆选项
    ''' </summary>
    Public Function Clone() As BeautifyColumnWidthOptions
        ' Every setting is copied field by field. A newly added property must also be listed here,
        ' or the clone silently falls back to that property's default value: Portrait, Normal,
        ' zero-centimetre margins, or a minimum font size of 8.
        Return New BeautifyColumnWidthOptions With {
            .OrientationMode = OrientationMode,
            .MarginMode = MarginMode,
            .UseCustomMargins = UseCustomMargins,
            .LeftMarginCm = LeftMarginCm,
            .RightMarginCm = RightMarginCm,
            .TopMarginCm = TopMarginCm,
            .BottomMarginCm = BottomMarginCm,
            .HeaderMarginCm = HeaderMarginCm,
            .FooterMarginCm = FooterMarginCm,
            .MinimumReadableFontSize = MinimumReadableFontSize,
            .FontSizeReductionPrompt = FontSizeReductionPrompt
        }
    End Function
End Class

''' <summary>
''' 字体缩小询问上下文
''' </summary>
Public Class BeautifyColumnWidthFontReductionPromptContext
    ''' <summary>
    ''' 目标地址
    ''' </summary>
    Public Property TargetAddress As String = ""

    ''' <summary>
    ''' 方向说明
    ''' </summary>
    Public Property OrientationText As String = ""

    ''' <summary>
    ''' 边距说明
    ''' </summary>
    Public Property MarginText As String = ""

    ''' <summary>
    ''' 可打印宽度
    ''' </summary>
    Public Property PrintableWidthPoints As Double

    ''' <summary>
    ''' 当前整体列宽
    ''' </summary>
    Public Property FinalRangeWidthPoints As Double

    ''' <summary>
    ''' 当前最小字号
    ''' </summary>
    Public Property CurrentMinimumFontSize As Double

    ''' <summary>
    ''' 最低可读字号
    ''' </summary>
    Public Property MinimumReadableFontSize As Double
End Class

''' <summary>
''' 美化列宽结果
''' </summary>
Public Class BeautifyColumnWidthResult
    ''' <summary>
    ''' 是否成功
    ''' </summary>
    Public Property IsSuccess As Boolean

    ''' <summary>
    ''' 目标地址
    ''' </summary>
    Public Property TargetAddress As String = ""

    ''' <summary>
    ''' 处理列数量
    ''' </summary>
    Public Property ProcessedColumnCount As Integer

    ''' <summary>
    ''' 处理行数量
    ''' </summary>
    Public Property ProcessedRowCount As Integer

    ''' <summary>
    ''' 可打印宽度
    ''' </summary>
    Public Property PrintableWidthPoints As Double

    ''' <summary>
    ''' 最终范围总列宽
    ''' </summary>
    Public Property FinalRangeWidthPoints As Double

    ''' <summary>
    ''' 是否已适应一页
    ''' </summary>
    Public Property FittedWithinPage As Boolean

    ''' <summary>
    ''' 页面方向说明
    ''' </summary>
    Public Property OrientationText As String = ""

    ''' <summary>
    ''' 页边距说明
    ''' </summary>
    Public Property MarginText As String = ""

    ''' <summary>
    ''' 处理说明
    ''' </summary>
    Public Property ResolutionNote As String = ""

    ''' <summary>
    ''' 建议
    ''' </summary>
    Public Property Suggestion As String = ""

    ''' <summary>
    ''' 是否缩小过字体
    ''' </summary>
    Public Property FontSizeReduced As Boolean

    ''' <summary>
    ''' 字体缩小步数
    ''' </summary>
    Public Property FontSizeReductionSteps As Integer

    ''' <summary>
    ''' 缩小后的最小字号
    ''' </summary>
    Public Property MinimumFontSizeAfterReduction As Double

    ''' <summary>
    ''' 是否拒绝缩小字体
    ''' </summary>
    Public Property UserDeclinedFontSizeReduction As Boolean

    ''' <summary>
    ''' 消息列表
    ''' </summary>
    Public ReadOnly Property Messages As New List(Of String)
End Class
End Namespace
