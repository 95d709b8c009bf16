' Plain data types for parameter pricing formulas. They cover the formula definition with its
' intervals, the text inputs and outcome of one evaluation, one row of the extract grid, and the
' counts returned by a template import. Only ParameterFormulaDefinition has behaviour: a deep copy
' and an identity key.
Namespace SELREREN.参数提取
Public Class ParameterFormulaDefinition
    Public Property Category As String = "主材"
    Public Property Name As String = ""
    Public Property Kind As String = "直接公式"
    Public Property ResultFormula As String = ""
    Public Property MetricFormula As String = ""
    Public Property MissingP3Mode As String = "不使用参数3"
    Public Property Enabled As Boolean = True
    Public Property IsBuiltIn As Boolean = False
    Public Property Remark As String = ""
    ''' <summary>
    ''' The list starts out empty rather than Nothing, so Clone and other callers can Add to it
    ''' straight away.
    ''' </summary>
    Public Property Intervals As List(Of ParameterFormulaInterval) = New List(Of ParameterFormulaInterval)

    Public Function Clone() As ParameterFormulaDefinition
        ' Each If(x, "") turns a Nothing string into an empty one, so a clone never carries
        ' Nothing text even when the source does.
        Dim result As New ParameterFormulaDefinition() With {
            .Category = If(Category, ""),
            .Name = If(Name, ""),
            .Kind = If(Kind, ""),
            .ResultFormula = If(ResultFormula, ""),
            .MetricFormula = If(MetricFormula, ""),
            .MissingP3Mode = If(MissingP3Mode, ""),
            .Enabled = Enabled,
            .IsBuiltIn = IsBuiltIn,
            .Remark = If(Remark, "")
        }

        ' Each interval is copied through its own Clone, so editing the copy's intervals leaves
        ' the source untouched. Nothing entries are dropped, and a Nothing list produces an empty
        ' list.
        If Intervals IsNot Nothing Then
            For Each one In Intervals
                If one IsNot Nothing Then
                    result.Intervals.Add(one.Clone())
                End If
            Next
        End If

        Return result
    End Function

    Public Function GetKey() As String
        ' The key joins the normalized category and the trimmed name with a null character, which
        ' typed text is unlikely to contain, so " 铜线 " and "铜线" in the same category share a key.
        Return ParameterFormulaConstants.NormalizeCategory(Category) & vbNullChar & If(Name, "").Trim()
    End Function
End Class

Public Class ParameterFormulaEvaluationContext
    Public Property P1Text As String = ""
    Public Property P2Text As String = ""
    Public Property P3Text As String = ""
    Public Property CopperPriceText As String = ""
    Public Property ProcessFeeText As String = ""
    Public Property WriteExcelFormula As Boolean
End Class

Public Class ParameterFormulaEvaluationResult
    Public Property Succeeded As Boolean
    ''' <summary>
    ''' Nullable, so "no numeric value" is kept apart from an actual 0.
    ''' </summary>
    Public Property Value As Double?
    Public Property ExcelFormula As String = ""
    Public Property ResultText As String = ""
    Public Property WarningText As String = ""
    Public Property ErrorText As String = ""
End Class

''' <summary>
''' One grid row of the parameter extract dialog: the source cell, the extracted parameters and
''' the priced result.
''' </summary>
Public Class ParameterExtractRow
    Public Property Index As Integer
    Public Property Address As String = ""
    Public Property WorksheetName As String = ""
    Public Property SourceRow As Integer
    Public Property SourceColumn As Integer
    Public Property SourceText As String = ""
    Public Property P1 As String = ""
    Public Property P2 As String = ""
    Public Property P3 As String = ""
    Public Property Brand As String = ""
    Public Property CopperPrice As String = ""
    Public Property ProcessFee As String = ""
    Public Property ResultText As String = ""
    ''' <summary>
    ''' Nothing means this row has no numeric result, as opposed to a result of 0.
    ''' </summary>
    Public Property ResultValue As Double?
    Public Property ExcelFormula As String = ""
    Public Property [Error] As String = ""
End Class

''' <summary>
''' Counts of the formulas and intervals read during a template import.
''' </summary>
Public Class ParameterFormulaTemplateImportResult
    Public Property FormulaCount As Integer
    Public Property IntervalCount As Integer
End Class
End Namespace
