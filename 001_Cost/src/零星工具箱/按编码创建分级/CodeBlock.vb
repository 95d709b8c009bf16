Option Strict Off
Option Explicit On

Namespace 零星工具箱.按编码创建分级
''' <summary>
''' 一个子目编码所管辖的连续行范围
''' 由主流程扫描预先计算，Phase_CreateStructure 消费
''' </summary>
Friend Class CodeBlock

    ' 分部工程行（sec_prnum，<=0 表示不存在）
    Property SubParentRow As Integer = -1
    ' 子目编码所在行（codeStart..codeEnd 范围的第一个编码行）
    Property CodeStartRow As Integer
    ' 本子目对应工程量行的最后一行（含）
    Property CodeEndRow   As Integer

End Class

End Namespace
