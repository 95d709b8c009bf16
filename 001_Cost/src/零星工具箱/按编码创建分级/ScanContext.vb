Option Strict Off
Option Explicit On

Imports Excel = Microsoft.Office.Interop.Excel

Namespace 零星工具箱.按编码创建分级
''' <summary>
''' 扫描阶段共享状态容器
''' 在 Phase_Scan 中初始化，在 Phase_HandleAmbiguous 中读写 AmbiguousRows
''' 向各方法传参时优先传整个 Ctx 而非散列数组参数
''' </summary>
Friend Class ScanContext

    ''' <summary>Excel 应用程序实例（用于 StatusBar 更新）</summary>
    Property App As Excel.Application
    ''' <summary>目标工作表</summary>
    Property Ws   As Excel.Worksheet
    ''' <summary>用户配置选项</summary>
    Property Opts As BillGroupByCodeOptions

    ' ================================================================
    '  扫描后填充（第一遍填充，后续阶段只读）
    ' ================================================================

    ''' <summary>数据区总行数（含表头/分隔行）</summary>
    Property TotalRows   As Integer
    ''' <summary>有效子目编码行数（用于进度展示）</summary>
    Property CodeRowCount As Integer

    ''' <summary>
    ''' RowHasCode(r)=True 表示第 r 行有子目编码（分部工程行/统计行不计入）
    ''' </summary>
    Property RowHasCode As Boolean()

    ''' <summary>
    ''' 多子目编码行立即写标题后遗留的"待补名称行"清单
    ''' 第一遍填充，补名称阶段只读
    ''' </summary>
    Property AmbiguousRows As List(Of AmbiguousRowInfo)

    ''' <summary>调用方窗体（用于独立弹窗的 Owner 设置）</summary>
    Property OwnerForm As System.Windows.Forms.Form

End Class

End Namespace
