' Keeps a column-insertion form state in step with the current Excel selection, turns that state
' into display text, and validates the user's counts before issuing confirmed options.
' UpdateSelection copies the selection facts into State and picks a summary message.
' UpdateFormState stores the two numeric inputs without checking them. TryConfirm checks the
' selection first and then the counts, stopping at the first failure. Only a fully successful
' TryConfirm replaces ConfirmedOptions, which otherwise keeps its last confirmed or default value.
Namespace 零星工具箱.批量处理.批量隔列插列
    Public Class AlternateColumnInsertViewModel
        ''' <summary>
        ''' Replaced only by a successful TryConfirm, so a failed attempt leaves the previously
        ''' confirmed values in place.
        ''' </summary>
        Private _confirmedOptions As AlternateColumnInsertOptions

        Public ReadOnly Property State As AlternateColumnInsertFormState

        Public ReadOnly Property ConfirmedOptions As AlternateColumnInsertOptions
            Get
                Return _confirmedOptions
            End Get
        End Property

        Public Sub New()
            State = New AlternateColumnInsertFormState()
            _confirmedOptions = New AlternateColumnInsertOptions()
        End Sub

        Public Sub UpdateSelection(info As AlternateColumnInsertSelectionInfo)
            ' A null argument is handled like a newly constructed selection info, so the state
            ' falls back to that object's defaults instead of throwing.
            Dim selectionInfo = If(info, New AlternateColumnInsertSelectionInfo())

            State.HasSelection = selectionInfo.HasSelection
            State.IsContinuousSelection = selectionInfo.IsContinuousSelection
            ' Negative counts are clamped, so -3 is stored as 0, and TryConfirm then rejects it as
            ' having no columns to process.
            State.SelectedColumnCount = Math.Max(0L, selectionInfo.SelectedColumnCount)
            ' A blank or whitespace-only address is stored as the placeholder, so the display text
            ' never shows an empty address.
            State.CurrentSelectionAddress = If(String.IsNullOrWhiteSpace(selectionInfo.SelectionAddress), "(无)", selectionInfo.SelectionAddress)

            ' The early returns happen after the flags, count and address have been updated, so
            ' only the summary text differs between these cases.
            If Not selectionInfo.HasSelection Then
                State.SelectionSummaryText = "请先在 Excel 中框选需要处理的区域。"
                Return
            End If

            If Not selectionInfo.IsContinuousSelection Then
                State.SelectionSummaryText = "当前为多区域选择，请改为一次连续框选。"
                Return
            End If

            ' Uses the raw count from the info object rather than the clamped value stored in
            ' State.
            State.SelectionSummaryText = "已选择 " & selectionInfo.SelectedColumnCount & " 列，处理第 " & selectionInfo.StartColumnIndex & "-" & selectionInfo.EndColumnIndex & " 列。"
        End Sub

        Public Function GetSelectionDisplayText() As String
            If Not State.HasSelection Then
                Return "当前选区: (无)"
            End If

            If Not State.IsContinuousSelection Then
                Return "当前选区: " & State.CurrentSelectionAddress & "（请选择连续区域）"
            End If

            Return "当前选区: " & If(State.CurrentSelectionAddress, "(无)")
        End Function

        Public Function GetSelectionSummaryText() As String
            Return If(State.SelectionSummaryText, "")
        End Function

        ''' <summary>
        ''' No range check is done here; values below 1 are only rejected when TryConfirm runs.
        ''' </summary>
        Public Sub UpdateFormState(intervalColumnCount As Integer, insertColumnCount As Integer)
            State.IntervalColumnCount = intervalColumnCount
            State.InsertColumnCount = insertColumnCount
        End Sub

        ''' <summary>
        ''' Checks run in a fixed order (selection present, contiguous, has columns, interval,
        ''' insert count) and return the first failure found.
        ''' </summary>
        Public Function TryConfirm() As AlternateColumnInsertValidationResult
            If Not State.HasSelection Then
                Return AlternateColumnInsertValidationResult.Fail("请先在 Excel 中框选需要处理的区域。", "批量隔列插列")
            End If

            If Not State.IsContinuousSelection Then
                Return AlternateColumnInsertValidationResult.Fail("暂不支持多区域选择，请改为一次连续框选。", "批量隔列插列")
            End If

            If State.SelectedColumnCount <= 0 Then
                Return AlternateColumnInsertValidationResult.Fail("当前选区没有可处理的列。", "批量隔列插列")
            End If

            If State.IntervalColumnCount < 1 Then
                Return AlternateColumnInsertValidationResult.Fail("每隔多少列必须大于等于 1。", "批量隔列插列")
            End If

            If State.InsertColumnCount < 1 Then
                Return AlternateColumnInsertValidationResult.Fail("插入多少列必须大于等于 1。", "批量隔列插列")
            End If

            ' A new instance is built on each success, so options handed out by an earlier
            ' confirmation are not altered by this one.
            _confirmedOptions = New AlternateColumnInsertOptions() With {
                .IntervalColumnCount = State.IntervalColumnCount,
                .InsertColumnCount = State.InsertColumnCount
            }

            Return AlternateColumnInsertValidationResult.Success(_confirmedOptions)
        End Function
    End Class
End Namespace
