' Hold the results of automatically matching rows to template items. A candidate pairs an item
' with its tree path, score and reason. A row result records the chosen item, the source of the
' match and the candidates that were weighed. The overall result counts detail rows, local matches
' and rows with no match.
Namespace 工作表工具.一键提量
    Friend Class BillTemplateMatchCandidate
        Public Property Item As BillTemplateItem
        Public Property NodePath As String = ""
        Public Property Score As Double
        Public Property Reason As String = ""
    End Class

    Friend Class BillTemplateAutoMatchRowResult
        Public Property Row As OneClickQuantityMergedRow
        Public Property SelectedItem As BillTemplateItem
        Public Property MatchSource As String = ""
        Public Property Score As Double
        Public Property Reason As String = ""
        Public Property Candidates As New List(Of BillTemplateMatchCandidate)
    End Class

    Friend Class BillTemplateAutoMatchResult
        Public Property TotalDetailRows As Integer
        Public Property LocalMatchedCount As Integer
        Public Property NoMatchCount As Integer
        Public Property Matches As New List(Of BillTemplateAutoMatchRowResult)
        ''' <summary>
        ''' Applied count mirrors LocalMatchedCount; no separate tally is kept.
        ''' </summary>
        Friend ReadOnly Property AppliedCount As Integer
            Get
                Return LocalMatchedCount
            End Get
        End Property
    End Class
End Namespace
