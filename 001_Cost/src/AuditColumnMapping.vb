''' <summary>
''' Holds the sheet column letters for each field of a priced item list and the first data row.
''' Name, feature and unit default to B, C and D, StartRow defaults to 5, and all other columns
''' default to empty text; an empty ColTotalQty turns off the total-quantity row filter in
''' AuditScanContext.
''' </summary>
Public Class AuditColumnMapping
    Public Property ColName As String = "B" '名称
    Public Property ColFeature As String = "C" '特征
    Public Property ColUnit As String = "D" '单位
    Public Property ColTotalQty As String = "" '合计工程量
    Public Property ColUnitPrice As String = ""  '综合单价
    Public Property ColLossRate As String = ""  '损耗率
    Public Property ColMaterialPrice As String = ""  '材料单价
    Public Property ColOtherPrice As String = ""  '其他单价
    Public Property ColMaterialTotal As String = ""  '材料合价
    Public Property ColOtherTotal As String = ""  '其他合价
    Public Property ColTotal As String = "" '合价
    Public Property ColBrand As String = "" '品牌
    Public Property StartRow As Integer = 5 '数据起始行
End Class
