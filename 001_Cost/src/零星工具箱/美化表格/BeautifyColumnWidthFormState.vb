Namespace 零星工具箱.美化表格
''' <summary>
''' 美化列宽窗体状态
''' </summary>
Public Class BeautifyColumnWidthFormState
    ''' <summary>
    ''' 当前选择地址
    ''' </summary>
    Public Property CurrentSelectionAddress As String = "(未选择)"

    ''' <summary>
    ''' 页面方向索引
    ''' </summary>
    Public Property OrientationIndex As Integer = 0

    ''' <summary>
    ''' 页边距索引
    ''' </summary>
    Public Property MarginIndex As Integer = 0

    ''' <summary>
    ''' 是否启用自定义边距
    ''' </summary>
    Public Property UseCustomMargins As Boolean = False

    ''' <summary>
    ''' 左边距文本
    ''' </summary>
    Public Property LeftMarginText As String = ""

    ''' <summary>
    ''' 右边距文本
    ''' </summary>
    Public Property RightMarginText As String = ""

    ''' <summary>
    ''' 上边距文本
    ''' </summary>
    Public Property TopMarginText As String = ""

    ''' <summary>
    ''' 下边距文本
    ''' </summary>
    Public Property BottomMarginText As String = ""

    ''' <summary>
    ''' 页眉边距文本
    ''' </summary>
    Public Property HeaderMarginText As String = ""

    ''' <summary>
    ''' 页脚边距文本
    ''' </summary>
    Public Property FooterMarginText As String = ""
End Class
End Namespace
