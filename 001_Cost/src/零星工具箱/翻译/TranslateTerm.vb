Namespace 零星工具箱.翻译
''' <summary>
''' 表示一条可用于本地短语翻译的术语记录。
''' </summary>
Public Class TranslateTerm
    ''' <summary>
    ''' 获取或设置源文本。
    ''' </summary>
    Public Property SourceText As String = ""

    ''' <summary>
    ''' 获取或设置目标文本。
    ''' </summary>
    Public Property TargetText As String = ""

    ''' <summary>
    ''' 获取或设置源语言，例如 zh 或 auto。
    ''' </summary>
    Public Property SourceLanguage As String = "zh"

    ''' <summary>
    ''' 获取或设置目标语言，例如 en。
    ''' </summary>
    Public Property TargetLanguage As String = "en"

    ''' <summary>
    ''' 获取或设置分类。
    ''' </summary>
    Public Property Category As String = ""

    ''' <summary>
    ''' 获取或设置优先级，数值越小越优先。
    ''' </summary>
    Public Property Priority As Integer = 100

    ''' <summary>
    ''' 获取或设置是否启用。
    ''' </summary>
    Public Property IsEnabled As Boolean = True
End Class
End Namespace
