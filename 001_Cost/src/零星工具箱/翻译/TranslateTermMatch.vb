Namespace 零星工具箱.翻译
''' <summary>
''' 表示一次分词得到的命中结果。
''' </summary>
Public Class TranslateTermMatch
    ''' <summary>
    ''' 获取或设置命中的术语数据。
    ''' </summary>
    Public Property Term As TranslateTerm

    ''' <summary>
    ''' 获取或设置该命中在原文中的起始位置。
    ''' </summary>
    Public Property Index As Integer
End Class
End Namespace
