Namespace 零星工具箱.随机数报价

''' <summary>
''' 随机数报价生成使用的标准化源行。
''' 这是进入受约束随机报价引擎之前的输入模型。
''' </summary>
Public Class RandomQuoteSourceRow
    ''' <summary>
    ''' Used as a dictionary key within each group, so it must be unique per generation call;
    ''' duplicate values make the engine throw.
    ''' </summary>
    Public Property RowIndex As Integer
    Public Property ProjectName As String = ""
    Public Property FeatureDescription As String = ""
    Public Property Unit As String = ""
    Public Property MainUnitPrice As Decimal
    Public Property Quantity As Decimal

    ''' <summary>
    ''' 去除规格文本后的分组 key，用于分组单调性校正。
    ''' </summary>
    Public Property GroupKey As String = ""

    ''' <summary>
    ''' 不含规格文本的具体同项 key，用于同项重复项一致性处理。
    ''' </summary>
    Public Property SameItemKey As String = ""

    ''' <summary>
    ''' 品目名称和特征描述中识别出的规格分数，用于组内候选输入排序。
    ''' </summary>
    Public Property SpecScore As Decimal
End Class

End Namespace
