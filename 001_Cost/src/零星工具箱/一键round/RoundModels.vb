' Plain data types passed between the Round dialog's view model, its entry module and the
' execution layer. They cover an outcome with an optional message and icon kind, the validated
' digits and formula-mode options, a validation verdict carrying either options or a rejection
' reason, and the dialog's editable display state. The factory methods turn Nothing strings into
' empty text, so consumers can test text without null checks. A validation success hands out a
' copy of the options, so later edits to the source object do not reach the result.
Namespace 零星工具箱.一键round
    ''' <summary>
    ''' 一键 Round 的执行结果。
    ''' 工作表层负责把它翻译成真实业务动作；弹窗层只负责承接展示。
    ''' </summary>
    Public Enum RoundExecutionMessageKind
        None
        Information
        Warning
        [Error]
    End Enum

    Public Enum WorkbookRoundExecutionStatus
        NotApplicable
        Unavailable
        Failed
        Success
        Cancelled
    End Enum

    ''' <summary>
    ''' 承接一键 Round 案例的结构化结果。
    ''' 案例层只返回成功/失败与提示语，不直接控制用户界面。
    ''' </summary>
    Public Class RoundExecutionResult
        Public Property IsSuccess As Boolean
        Public Property Message As String = ""
        Public Property Caption As String = ""
        Public Property MessageKind As RoundExecutionMessageKind = RoundExecutionMessageKind.None

        ''' <summary>
        ''' True only for text with a non-whitespace character; Success() leaves Message empty, so a
        ''' plain success reports False.
        ''' </summary>
        Public ReadOnly Property HasMessage As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(Message)
            End Get
        End Property

        Public Shared Function Success() As RoundExecutionResult
            Return New RoundExecutionResult With {.IsSuccess = True}
        End Function

        Public Shared Function Fail(message As String,
                                    caption As String,
                                    kind As RoundExecutionMessageKind) As RoundExecutionResult
            Return New RoundExecutionResult With {
                .IsSuccess = False,
                .Message = If(message, ""),
                .Caption = If(caption, ""),
                .MessageKind = kind
            }
        End Function
    End Class

    ''' <summary>
    ''' 表示一次执行前已经完成全部校验的 Round 参数。
    ''' 这样案例层拿到的就是“可执行选项”，不再承担重复输入校验职责。
    ''' </summary>
    Public Class RoundOptions
        Public Property Digits As Integer = 2
        Public Property UseFormulaMode As Boolean = False

        ''' <summary>
        ''' Copies both fields; the view model and RoundValidationResult.Success copy through this
        ''' so they never share one mutable instance with their caller.
        ''' </summary>
        Public Function Clone() As RoundOptions
            Return New RoundOptions With {
                .Digits = Digits,
                .UseFormulaMode = UseFormulaMode
            }
        End Function
    End Class

    ''' <summary>
    ''' 表达一次输入校验的结果。
    ''' ViewModel 只通过这个对象把“拒绝原因”和“可执行选项”交给 Form，避免 Form 自己重复校验。
    ''' </summary>
    Public Class RoundValidationResult
        Public Property IsValid As Boolean
        Public Property ErrorMessage As String = ""
        Public Property ErrorTitle As String = ""
        Public Property Options As RoundOptions

        Public Shared Function Success(options As RoundOptions) As RoundValidationResult
            ' A Nothing argument falls back to the defaults (2 digits, formula mode off) before it
            ' is copied.
            Return New RoundValidationResult With {
                .IsValid = True,
                .Options = If(options, New RoundOptions()).Clone()
            }
        End Function

        Public Shared Function Fail(errorMessage As String, errorTitle As String) As RoundValidationResult
            ' Options stays Nothing on failure, so callers must check IsValid before reading it.
            Return New RoundValidationResult With {
                .IsValid = False,
                .ErrorMessage = If(errorMessage, ""),
                .ErrorTitle = If(errorTitle, "")
            }
        End Function
    End Class

    ''' <summary>
    ''' 表示对话框当前可展示、可编辑的界面状态。
    ''' ViewModel 只维护这些显示字段，不直接操作控件。
    ''' </summary>
    Public Class RoundFormState
        ''' <summary>
        ''' Defaults match RoundOptions (2 digits, formula mode off), and (无) is the same
        ''' placeholder RoundViewModel stores for an empty address.
        ''' </summary>
        Public Property CurrentSelectionAddress As String = "(无)"
        Public Property DigitsText As String = "2"
        Public Property UseFormulaMode As Boolean = False
    End Class
End Namespace
