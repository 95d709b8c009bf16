' Keeps the dialog's form state and turns it into confirmed insert options. UpdateSelection copies
' a selection snapshot into State and builds the summary text, and UpdateFormState stores the two
' user-entered counts. TryConfirm checks the selection and the counts in a fixed order and, only
' on success, replaces ConfirmedOptions. Until the first successful confirm, ConfirmedOptions
' holds default options.
Namespace 零星工具箱.批量处理.批量隔行插行
Public Class AlternateRowInsertViewModel
    ''' <summary>
    ''' Seeded by the constructor and reassigned only by a passing TryConfirm.
    ''' </summary>
    Private _confirmedOptions As AlternateRowInsertOptions

    Public ReadOnly Property State As AlternateRowInsertFormState

    Public ReadOnly Property ConfirmedOptions As AlternateRowInsertOptions
        Get
            Return _confirmedOptions
        End Get
    End Property

    Public Sub New()
        State = New AlternateRowInsertFormState()
        _confirmedOptions = New AlternateRowInsertOptions()
    End Sub

    Public Sub UpdateSelection(info As AlternateRowInsertSelectionInfo)
        ' A Nothing argument is treated as an empty snapshot, so State falls back to the
        ' no-selection case.
        Dim selectionInfo As AlternateRowInsertSelectionInfo = If(info, New AlternateRowInsertSelectionInfo())

        State.HasSelection = selectionInfo.HasSelection
        State.IsContinuousSelection = selectionInfo.IsContinuousSelection
        State.SelectedRowCount = Math.Max(0, selectionInfo.SelectedRowCount)
        State.CurrentSelectionAddress = If(String.IsNullOrWhiteSpace(selectionInfo.SelectionAddress), "(无)", selectionInfo.SelectionAddress)

        If Not selectionInfo.HasSelection Then
            State.SelectionSummaryText = "请先在 Excel 中框选需要处理的区域。"
        ElseIf Not selectionInfo.IsContinuousSelection Then
            State.SelectionSummaryText = "当前为多区域选择，请改为一次连续框选。"
        Else
            ' Start and end come from the snapshot rather than State, so a whole-column selection
            ' shows used-range rows, e.g. 10 rows, rows 3-12.
            State.SelectionSummaryText = $"已选择 {selectionInfo.SelectedRowCount} 行，处理第 {selectionInfo.StartRowIndex}-{selectionInfo.EndRowIndex} 行。"
        End If
    End Sub

    Public Function GetSelectionDisplayText() As String
        If Not State.HasSelection Then
            Return "当前选区: (无)"
        End If
        If Not State.IsContinuousSelection Then
            Return "当前选区: " & State.CurrentSelectionAddress & "（请选择连续区域）"
        End If

        ' The fallback covers a State that UpdateSelection has never filled.
        Return "当前选区: " & If(State.CurrentSelectionAddress, "(无)")
    End Function

    Public Function GetSelectionSummaryText() As String
        Return If(State.SelectionSummaryText, "")
    End Function

    ''' <summary>
    ''' Stores the values unchecked; values below 1 are rejected later by TryConfirm.
    ''' </summary>
    Public Sub UpdateFormState(intervalRowCount As Integer, insertRowCount As Integer)
        State.IntervalRowCount = intervalRowCount
        State.InsertRowCount = insertRowCount
    End Sub

    ''' <summary>
    ''' Checks stop at the first failure, and selection checks run before count checks, so only the
    ''' earliest problem is reported.
    ''' </summary>
    Public Function TryConfirm() As AlternateRowInsertValidationResult
        If Not State.HasSelection Then
            Return AlternateRowInsertValidationResult.Fail("请先在 Excel 中框选需要处理的区域。", "批量隔行插行")
        End If

        If Not State.IsContinuousSelection Then
            Return AlternateRowInsertValidationResult.Fail("暂不支持多区域选择，请改为一次连续框选。", "批量隔行插行")
        End If

        ' Catches the zero count that CreateSelectionInfo records when row reads fail.
        If State.SelectedRowCount <= 0 Then
            Return AlternateRowInsertValidationResult.Fail("当前选区没有可处理的行。", "批量隔行插行")
        End If

        If State.IntervalRowCount < 1 Then
            Return AlternateRowInsertValidationResult.Fail("每隔多少行必须大于等于 1。", "批量隔行插行")
        End If

        If State.InsertRowCount < 1 Then
            Return AlternateRowInsertValidationResult.Fail("插入多少行必须大于等于 1。", "批量隔行插行")
        End If

        ' A new object is assigned, so options returned by an earlier confirm are left unchanged.
        _confirmedOptions = New AlternateRowInsertOptions() With {
            .IntervalRowCount = State.IntervalRowCount,
            .InsertRowCount = State.InsertRowCount
        }

        Return AlternateRowInsertValidationResult.Success(_confirmedOptions)
    End Function
End Class
End Namespace
