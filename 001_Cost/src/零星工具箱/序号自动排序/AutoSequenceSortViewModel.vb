' Keeps the dialog's form state and turns it into validated sort options. UpdateSelection takes
' freshly read selection info and carries earlier column choices over when those columns are still
' selectable; otherwise it falls back to the recommendations. UpdateFormState copies the user's
' edits into State. TryConfirm checks State and, if the checks pass, stores and returns the
' confirmed options. State is the one record these calls share, so current control values need to
' reach it through UpdateFormState before TryConfirm reads them.
Namespace 零星工具箱.序号自动排序

    Public Class AutoSequenceSortViewModel

        Public ReadOnly Property State As AutoSequenceSortFormState = New AutoSequenceSortFormState()
        ''' <summary>
        ''' Replaced only by a successful TryConfirm; until then it holds default options.
        ''' </summary>
        Public ReadOnly Property ConfirmedOptions As AutoSequenceSortOptions
            Get
                Return _confirmedOptions
            End Get
        End Property

        Private _confirmedOptions As AutoSequenceSortOptions = New AutoSequenceSortOptions()

        Public Sub UpdateSelection(info As AutoSequenceSortSelectionInfo)
            Dim safeInfo As AutoSequenceSortSelectionInfo = If(info, New AutoSequenceSortSelectionInfo())
            ' Previous choices are captured before the new options overwrite State, so they can be
            ' reused when the same columns are still in the selection.
            Dim previousSequenceColumn As Integer = State.SelectedSequenceColumnIndex
            Dim previousProjectNameColumn As Integer = State.SelectedProjectNameColumnIndex
            Dim previousProjectFeatureColumn As Integer = State.SelectedProjectFeatureColumnIndex
            State.CurrentSelectionAddress = If(String.IsNullOrWhiteSpace(safeInfo.SelectionAddress), "(无)", safeInfo.SelectionAddress)
            State.IsContinuousSelection = safeInfo.IsContinuousSelection
            ' The list is cloned with Nothing entries skipped, so State does not share item
            ' objects with the info.
            State.ColumnOptions = CloneOptions(safeInfo.ColumnOptions)

            ' A multi-area selection, or one with no columns, clears every choice.
            If Not State.IsContinuousSelection OrElse State.ColumnOptions.Count = 0 Then
                State.SelectedSequenceColumnIndex = 0
                State.SelectedProjectNameColumnIndex = 0
                State.SelectedProjectFeatureColumnIndex = 0
                Return
            End If

            ' Example: if column 5 was chosen before and the new selection covers columns 3 to 7,
            ' 5 is kept even when the recommendation is 4. If the new selection covers 6 to 8, the
            ' recommendation is used when it is in range, otherwise 0.
            State.SelectedSequenceColumnIndex = ResolveSelectedColumnIndex(
                previousSequenceColumn,
                State.ColumnOptions,
                safeInfo.RecommendedSequenceColumnIndex)

            State.SelectedProjectNameColumnIndex = ResolveSelectedColumnIndex(
                previousProjectNameColumn,
                State.ColumnOptions,
                safeInfo.RecommendedProjectNameColumnIndex)

            State.SelectedProjectFeatureColumnIndex = ResolveSelectedColumnIndex(
                previousProjectFeatureColumn,
                State.ColumnOptions,
                safeInfo.RecommendedProjectFeatureColumnIndex)

            ' The name column wins a clash: if both resolved to the same column, the feature
            ' choice is dropped.
            If State.SelectedProjectNameColumnIndex > 0 AndAlso
               State.SelectedProjectNameColumnIndex = State.SelectedProjectFeatureColumnIndex Then
                State.SelectedProjectFeatureColumnIndex = 0
            End If
        End Sub

        Public Function GetSelectionDisplayText() As String
            ' The warning suffix appears only for a non-continuous selection that has an address.
            If Not State.IsContinuousSelection AndAlso Not String.IsNullOrWhiteSpace(State.CurrentSelectionAddress) Then
                Return "当前选区: " & State.CurrentSelectionAddress & "（请选择连续区域）"
            Else
                Return "当前选区: " & (If(State.CurrentSelectionAddress, "(无)"))
            End If
        End Function

        ''' <summary>
        ''' Writes the values as given with no range checks; TryConfirm does the validation.
        ''' </summary>
        Public Sub UpdateFormState(sequenceColumnIndex As Integer, projectNameColumnIndex As Integer, projectFeatureColumnIndex As Integer, startRowIndex As Integer)
            State.SelectedSequenceColumnIndex = sequenceColumnIndex
            State.SelectedProjectNameColumnIndex = projectNameColumnIndex
            State.SelectedProjectFeatureColumnIndex = projectFeatureColumnIndex
            State.StartRowIndex = startRowIndex
        End Sub

        ''' <summary>
        ''' Checks run in a fixed order and only the first failure is returned, so the user sees one
        ''' message at a time.
        ''' </summary>
        Public Function TryConfirm() As AutoSequenceSortValidationResult
            If Not State.IsContinuousSelection OrElse State.ColumnOptions.Count = 0 Then
                Return AutoSequenceSortValidationResult.Fail("请先在 Excel 中选择连续区域。", "序号自动排序")
            End If

            If State.SelectedSequenceColumnIndex <= 0 Then
                Return AutoSequenceSortValidationResult.Fail("请选择序号列。", "序号自动排序")
            End If

            If State.StartRowIndex < 1 Then
                Return AutoSequenceSortValidationResult.Fail("起始行必须大于等于 1。", "序号自动排序")
            End If

            ' At least one break column is required, and either one alone is enough.
            If State.SelectedProjectNameColumnIndex <= 0 AndAlso State.SelectedProjectFeatureColumnIndex <= 0 Then
                Return AutoSequenceSortValidationResult.Fail("请至少选择一个打断列（项目名称列或项目特征列）。", "序号自动排序")
            End If

            If State.SelectedProjectNameColumnIndex > 0 AndAlso
               State.SelectedProjectFeatureColumnIndex > 0 AndAlso
               State.SelectedProjectNameColumnIndex = State.SelectedProjectFeatureColumnIndex Then
                Return AutoSequenceSortValidationResult.Fail("项目名称列和项目特征列不能选择同一列。", "序号自动排序")
            End If

            ' The sequence index is already positive here, so an unselected break column (0) never
            ' matches it.
            If State.SelectedSequenceColumnIndex = State.SelectedProjectNameColumnIndex OrElse
               State.SelectedSequenceColumnIndex = State.SelectedProjectFeatureColumnIndex Then
                Return AutoSequenceSortValidationResult.Fail("序号列不能与打断列相同。", "序号自动排序")
            End If

            ' A fresh object is built and Success stores a clone of it, so the returned Options
            ' and ConfirmedOptions are separate objects.
            _confirmedOptions = New AutoSequenceSortOptions() With {
                .SequenceColumnIndex = State.SelectedSequenceColumnIndex,
                .ProjectNameColumnIndex = State.SelectedProjectNameColumnIndex,
                .ProjectFeatureColumnIndex = State.SelectedProjectFeatureColumnIndex,
                .StartRowIndex = State.StartRowIndex
            }

            Return AutoSequenceSortValidationResult.Success(_confirmedOptions)
        End Function

        ''' <summary>
        ''' Prefers the previous choice, then the recommendation, and returns 0 when neither is
        ''' among the current column options.
        ''' </summary>
        Private Shared Function ResolveSelectedColumnIndex(previousColumnIndex As Integer, options As List(Of AutoSequenceSortColumnOption), recommendedColumnIndex As Integer) As Integer
            If HasColumnOption(options, previousColumnIndex) Then
                Return previousColumnIndex
            End If

            If HasColumnOption(options, recommendedColumnIndex) Then
                Return recommendedColumnIndex
            End If

            Return 0
        End Function

        Private Shared Function HasColumnOption(options As List(Of AutoSequenceSortColumnOption), columnIndex As Integer) As Boolean
            ' Indices of 0 or below mean unselected and never match an option.
            If options Is Nothing OrElse columnIndex <= 0 Then Return False

            For Each [option] As AutoSequenceSortColumnOption In options
                If [option] IsNot Nothing AndAlso [option].ColumnIndex = columnIndex Then
                    Return True
                End If
            Next

            Return False
        End Function

        Private Shared Function CloneOptions(options As List(Of AutoSequenceSortColumnOption)) As List(Of AutoSequenceSortColumnOption)
            Dim result As New List(Of AutoSequenceSortColumnOption)()
            If options Is Nothing Then Return result
            For Each item As AutoSequenceSortColumnOption In options
                If item IsNot Nothing Then
                    result.Add(item.Clone())
                End If
            Next

            Return result
        End Function

    End Class

End Namespace
