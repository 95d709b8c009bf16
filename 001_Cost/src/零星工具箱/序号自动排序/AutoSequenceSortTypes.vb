' Holds the data passed between the selection reader, the view model and the sort run. That data
' covers the chosen column indices and start row, what was read from the Excel selection, and the
' outcome of validating the user's choices. Column indices follow the sheet column numbers
' produced by the selection reader, with 0 meaning no column is chosen.
Namespace 零星工具箱.序号自动排序

    Public Class AutoSequenceSortOptions
        ''' <summary>
        ''' 序号列索引（0 表示未选择）
        ''' </summary>
        Public Property SequenceColumnIndex As Integer = 0

        ''' <summary>
        ''' 项目名称列索引（0 表示未选择）
        ''' </summary>
        Public Property ProjectNameColumnIndex As Integer = 0

        ''' <summary>
        ''' 项目特征列索引（0 表示未选择）
        ''' </summary>
        Public Property ProjectFeatureColumnIndex As Integer = 0

        ''' <summary>
        ''' 起始行（从 1 开始）
        ''' </summary>
        Public Property StartRowIndex As Integer = 5

        ''' <summary>
        ''' Copies all four values so a caller can change the copy without affecting this instance.
        ''' </summary>
        Public Function Clone() As AutoSequenceSortOptions
            Return New AutoSequenceSortOptions() With {
                .SequenceColumnIndex = Me.SequenceColumnIndex,
                .ProjectNameColumnIndex = Me.ProjectNameColumnIndex,
                .ProjectFeatureColumnIndex = Me.ProjectFeatureColumnIndex,
                .StartRowIndex = Me.StartRowIndex
            }
        End Function
    End Class

    Public Class AutoSequenceSortSelectionInfo
        Public Property HasSelection As Boolean = False     ' 仅表示是否有活动区域；True 代表有选区
        Public Property SelectionAddress As String = "(无)"  ' 选区地址，用于显示
        ''' <summary>
        ''' Defaults to True; only a multi-area or unreadable selection sets it False.
        ''' </summary>
        Public Property IsContinuousSelection As Boolean = True
        Public Property ColumnOptions As List(Of AutoSequenceSortColumnOption) =
            New List(Of AutoSequenceSortColumnOption)()
        ''' <summary>
        ''' Recommended indices stay 0 when no header matched; the view model uses them only if they
        ''' appear in ColumnOptions.
        ''' </summary>
        Public Property RecommendedSequenceColumnIndex As Integer = 0
        Public Property RecommendedProjectNameColumnIndex As Integer = 0
        Public Property RecommendedProjectFeatureColumnIndex As Integer = 0
    End Class

    Public Class AutoSequenceSortValidationResult
        Public Property IsValid As Boolean

        Public Property ErrorMessage As String = ""

        Public Property ErrorTitle As String = ""

        Public Property Options As AutoSequenceSortOptions

        ''' <summary>
        ''' Stores a clone, so later edits to the passed options do not change the result; Nothing
        ''' yields default options.
        ''' </summary>
        Public Shared Function Success(options As AutoSequenceSortOptions) As AutoSequenceSortValidationResult
            Return New AutoSequenceSortValidationResult() With {
                .IsValid = True,
                .Options = (If(options, New AutoSequenceSortOptions())).Clone()
            }
        End Function

        ''' <summary>
        ''' Nothing arguments become empty strings, so callers can show the text without null
        ''' checks.
        ''' </summary>
        Public Shared Function Fail(errorMessage As String, errorTitle As String) As AutoSequenceSortValidationResult
            Return New AutoSequenceSortValidationResult() With {
                .IsValid = False,
                .ErrorMessage = If(errorMessage, ""),
                .ErrorTitle = If(errorTitle, "")
            }
        End Function
    End Class

End Namespace
