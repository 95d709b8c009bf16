' Checks that each row's total column equals its total-quantity column, using the shared formula
' rule.
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' 成本模板公式文本检查
''' </summary>
Public Class CostTemplateFormulaTextRule
    Inherits ColumnFormulaCheckRule

    Public Sub New()
        MyBase.New("成本模板公式文本检查", "ColTotal", New String() {"ColTotalQty"}, "合计工程量", Nothing)
    End Sub
End Class
