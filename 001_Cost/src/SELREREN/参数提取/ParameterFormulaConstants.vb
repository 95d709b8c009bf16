' Maps the synonyms users type for formula category, formula kind and missing-parameter-3 handling
' onto one canonical label each. Callers such as the evaluator can then compare against a single
' constant per case. The class holds only constants and shared functions.
Namespace SELREREN.参数提取

    Public NotInheritable Class ParameterFormulaConstants
        Public Const CategoryMaterial As String = "主材"
        Public Const CategoryLabor As String = "劳务"

        Public Const KindDirect As String = "直接公式"
        Public Const KindInterval As String = "区间公式"

        Public Const MissingP3None As String = "不使用参数3"
        Public Const MissingP3Require As String = "缺少参数3时报错"
        Public Const MissingP3UseProjectedArea As String = "缺少参数3时按投影面积"

        ''' <summary>
        ''' The private constructor keeps the class from being instantiated, since every member is
        ''' shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Null becomes empty and recognized synonyms map to the canonical constant. Any other
        ''' text, the canonical labels included, comes back trimmed, so an unknown category passes
        ''' through unchanged instead of failing.
        ''' </summary>
        Public Shared Function NormalizeCategory(value As String) As String
            Select Case If(value, "").Trim()
                Case "材料", "主材公式价格"
                    Return CategoryMaterial
                Case "人工", "劳务公式价格"
                    Return CategoryLabor
                Case CategoryMaterial, CategoryLabor
                    Return If(value, "").Trim()
                Case Else
                    Return If(value, "").Trim()
            End Select
        End Function

        ''' <summary>
        ''' Follows the same pattern as NormalizeCategory: unknown kinds come back trimmed, and the
        ''' evaluator treats them as direct formulas.
        ''' </summary>
        Public Shared Function NormalizeKind(value As String) As String
            Select Case If(value, "").Trim()
                Case "公式", "直接", "计算公式"
                    Return KindDirect
                Case "区间", "区间价格", "区间单价"
                    Return KindInterval
                Case KindDirect, KindInterval
                    Return If(value, "").Trim()
                Case Else
                    Return If(value, "").Trim()
            End Select
        End Function

        ''' <summary>
        ''' Unlike the other two normalizers, null or blank input maps to MissingP3None rather than
        ''' to an empty string. Unrecognized text is returned trimmed, and the evaluator treats that
        ''' the same as any mode other than Require.
        ''' </summary>
        Public Shared Function NormalizeMissingP3Mode(value As String) As String
            Dim text = If(value, "").Trim()
            If text.Length = 0 OrElse text = "无" OrElse text = "不使用" Then Return MissingP3None
            If text = "必填" OrElse text = "报错" OrElse text = "缺少时报错" Then Return MissingP3Require
            If text = "投影面积" OrElse text = "面积兜底" OrElse text = "缺少时按投影面积" Then Return MissingP3UseProjectedArea
            If text = MissingP3None OrElse text = MissingP3Require OrElse text = MissingP3UseProjectedArea Then
                Return text
            End If
            Return text
        End Function
    End Class

End Namespace
