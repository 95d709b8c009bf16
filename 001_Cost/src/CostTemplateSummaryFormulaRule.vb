Imports Microsoft.Office.Interop.Excel

''' <summary>
''' 成本模板汇总行公式校验规则
''' 基于通用 ColumnFormulaCheckRule 框架实现：
''' - 目标列：合计 (ColTotal)
''' - 因子列：工程量 (ColTotalQty) × 全费用综合单价 (ColUnitPrice)
''' </summary>
Public Class CostTemplateSummaryFormulaRule
    Inherits ColumnFormulaCheckRule

    Public Sub New()
        ' No addend is used. The expected total is quantity × unit price, e.g. 10 × 35.5 = 355.
        MyBase.New("成本模板汇总公式检查",
            "ColTotal",
            New String() {"ColTotalQty", "ColUnitPrice"},
            "合计工程量*全费用综合单价",
            Nothing)
    End Sub
End Class
