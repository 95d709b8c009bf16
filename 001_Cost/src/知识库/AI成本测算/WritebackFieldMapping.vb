' Defines one mapping from an audit result source key to a target sheet column letter. A reserved
' source key selects the assembled remark instead of a regular field.
Namespace 知识库.AI成本测算
''' <summary>
''' 审计回填的「字段→列」映射单元。
''' 每行定义一件事：把哪个数据来源（审计结果字段）写入表格哪一列。
''' </summary>
Public Class WritebackFieldMapping
    ''' <summary>备注的虚拟来源键。
    ''' 用户在映射表里把"审计字段"设为此值即可把组装后的备注写入相应列。</summary>
    Public Const RemarkSourceKey As String = "__AI审计__"

    ''' <summary>表头/UI 显示名。</summary>
    Public Property Label As String = ""

    ''' <summary>审计字段（"审计字段"列）。可取 RemarkSourceKey（备注）或其他来源键。</summary>
    Public Property SourceKey As String = ""

    ''' <summary>目标列字母（如 "G"、"K"）。</summary>
    Public Property TargetColumnLetter As String = ""

    Public Sub New()
    End Sub

    Public Sub New(label As String, sourceKey As String, targetColumnLetter As String)
        Me.Label = If(label, "")
        Me.SourceKey = If(sourceKey, "")
        Me.TargetColumnLetter = If(targetColumnLetter, "")
    End Sub

    Public Function IsRemark() As Boolean
        ' Ordinal comparison, so the source key must equal the reserved key character for
        ' character.
        Return String.Equals(SourceKey, RemarkSourceKey, StringComparison.Ordinal)
    End Function

    Public Function IsComplete() As Boolean
        ' Label is not checked, so a mapping that has only a source key and a column letter counts
        ' as complete.
        Return Not String.IsNullOrWhiteSpace(SourceKey) AndAlso Not String.IsNullOrWhiteSpace(TargetColumnLetter)
    End Function
End Class
End Namespace
