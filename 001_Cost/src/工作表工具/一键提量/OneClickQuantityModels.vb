' Models for one-click quantity extraction. They cover the per-sheet column choices, the pairing
' of a sheet plan with those choices, and the merged rows with per-unit quantities and the totals
' computed before pivoting.
Namespace 工作表工具.一键提量
    Friend Class OneClickQuantitySheetOptions
        Public Property Cancelled As Boolean
        Public Property PivotColumnIndices As New List(Of Integer)
        ''' <summary>
        ''' A value of -1 means no column has been chosen for this role.
        ''' </summary>
        Public Property QuantityColumnIndex As Integer = -1
        Public Property CategoryColumnIndex As Integer = -1
        Public Property AreaColumnIndex As Integer = -1
        Public Property StartRowIndex As Integer = 2
    End Class

    Friend Class OneClickQuantityConfiguredSheet
        Public Property Plan As OneClickQuantitySheetPlan
        Public Property Options As OneClickQuantitySheetOptions
    End Class

    Friend Class OneClickQuantityMergedRow
        Public Property SourceSheetName As String = ""
        Public Property SourceRowIndex As Integer
        Public Property SectionName As String = ""
        Public Property UnitName As String = ""
        Public Property ItemName As String = ""
        Public Property ProjectCode As String = ""
        Public Property FeatureText As String = ""
        Public Property UnitText As String = ""
        Public Property Quantity As Double
        ''' <summary>
        ''' Quantities are keyed by unit name with ordinal, case-sensitive comparison.
        ''' </summary>
        Public Property UnitQuantities As New Dictionary(Of String, Double)(StringComparer.Ordinal)
        ''' <summary>
        ''' New rows default to 分项工程, which makes them eligible for project code renumbering by
        ''' EnsureUniqueProjectCodes.
        ''' </summary>
        Public Property RowType As String = "分项工程"
    End Class

    Friend Class OneClickQuantityMergedResult
        Public Property Rows As New List(Of OneClickQuantityMergedRow)
        Public Property UnitNames As New List(Of String)
        Public Property UnitParentNames As New List(Of String)
        Public Property UnitPrePivotSums As New Dictionary(Of String, Double)(StringComparer.Ordinal)
        Public Property PrePivotSum As Double
    End Class
End Namespace
