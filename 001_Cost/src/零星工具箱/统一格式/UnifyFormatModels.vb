' Plain data types that carry the unify-format feature from form input, through validation, to the
' report of a run. The form state keeps numeric inputs as raw text; validation turns that text
' into a typed options object, or into a failure with a message and title. An execution result
' reports either success with a processed count or failure with a message kind for display.
' Options are copied with Clone wherever they pass between holders, so editing one copy never
' changes another.
Option Strict On
Option Explicit On

Namespace 零星工具箱.统一格式

    Public Class UnifyFormatExecutionResult
        Public Property IsSuccess As Boolean
        Public Property ProcessedCount As Integer
        Public Property Message As String = ""
        Public Property Caption As String = ""
        Public Property MessageKind As UnifyFormatMessageKind = UnifyFormatMessageKind.None

        ''' <summary>
        ''' True only for a non-blank Message, so a success created with the default empty message
        ''' produces no dialog.
        ''' </summary>
        Public ReadOnly Property HasMessage As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(Message)
            End Get
        End Property

        ''' <summary>
        ''' A negative count is clamped, so -3 is stored as 0. Null text becomes empty, and the kind
        ''' is always Information, even when no message is given.
        ''' </summary>
        Public Shared Function Success(processedCount As Integer,
                                       Optional message As String = "",
                                       Optional caption As String = "") As UnifyFormatExecutionResult
            Return New UnifyFormatExecutionResult() With {
                .IsSuccess = True,
                .ProcessedCount = Math.Max(0, processedCount),
                .Message = If(message, ""),
                .Caption = If(caption, ""),
                .MessageKind = UnifyFormatMessageKind.Information
            }
        End Function

        ''' <summary>
        ''' ProcessedCount keeps its default of 0 on failure.
        ''' </summary>
        Public Shared Function Fail(message As String,
                                    caption As String,
                                    kind As UnifyFormatMessageKind) As UnifyFormatExecutionResult
            Return New UnifyFormatExecutionResult() With {
                .IsSuccess = False,
                .Message = If(message, ""),
                .Caption = If(caption, ""),
                .MessageKind = kind
            }
        End Function
    End Class

    ''' <summary>
    ''' Because it inherits EventArgs, it can travel as an event argument; the module's OnConfirm
    ''' handler receives it that way.
    ''' </summary>
    Public Class UnifyFormatOptions
        Inherits EventArgs

        Public Property SymbolMode As SymbolUnifyMode = SymbolUnifyMode.ToChinese
        Public Property TrimSpaces As Boolean = True
        Public Property RemoveAllSpaces As Boolean = False
        Public Property CleanLineBreaks As Boolean = False
        Public Property UnifyDigitsToEnglish As Boolean = False
        Public Property KeepDecimalPlaces As Boolean = False
        ''' <summary>
        ''' Only meaningful when KeepDecimalPlaces is set; the view model overwrites this default
        ''' only in that case.
        ''' </summary>
        Public Property DecimalPlaces As Integer = 2
        Public Property UnifyFont As Boolean = True
        Public Property FontName As String = "微软雅黑"
        Public Property UnifyFontSize As Boolean = True
        Public Property FontSize As Double = 10.0R
        Public Property SmartAlignment As Boolean = False
        ''' <summary>
        ''' Only read when SmartAlignment is set; otherwise the default of 1 stays.
        ''' </summary>
        Public Property HeaderRowCount As Integer = 1

        ''' <summary>
        ''' Copies every property one by one. All of them are value types or strings, so the copy
        ''' shares nothing mutable. A newly added property must be added here too, or clones will
        ''' silently reset it to its default.
        ''' </summary>
        Public Function Clone() As UnifyFormatOptions
            Return New UnifyFormatOptions() With {
                .SymbolMode = Me.SymbolMode,
                .TrimSpaces = Me.TrimSpaces,
                .RemoveAllSpaces = Me.RemoveAllSpaces,
                .CleanLineBreaks = Me.CleanLineBreaks,
                .UnifyDigitsToEnglish = Me.UnifyDigitsToEnglish,
                .KeepDecimalPlaces = Me.KeepDecimalPlaces,
                .DecimalPlaces = Me.DecimalPlaces,
                .UnifyFont = Me.UnifyFont,
                .FontName = Me.FontName,
                .UnifyFontSize = Me.UnifyFontSize,
                .FontSize = Me.FontSize,
                .SmartAlignment = Me.SmartAlignment,
                .HeaderRowCount = Me.HeaderRowCount
            }
        End Function
    End Class

    Public Class UnifyFormatSelectionInfo
        Public Property HasSelection As Boolean
        Public Property SelectionAddress As String = ""
    End Class

    Public Class UnifyFormatValidationResult
        Public Property IsValid As Boolean
        Public Property ErrorMessage As String = ""
        Public Property ErrorTitle As String = ""
        ''' <summary>
        ''' Stays Nothing on a failed validation, so callers must check IsValid before reading it.
        ''' </summary>
        Public Property Options As UnifyFormatOptions

        Public Shared Function Success(options As UnifyFormatOptions) As UnifyFormatValidationResult
            Return New UnifyFormatValidationResult() With {
                .IsValid = True,
                .Options = If(options, New UnifyFormatOptions()).Clone()
            }
        End Function

        Public Shared Function Fail(errorMessage As String,
                                    errorTitle As String) As UnifyFormatValidationResult
            Return New UnifyFormatValidationResult() With {
                .IsValid = False,
                .ErrorMessage = If(errorMessage, ""),
                .ErrorTitle = If(errorTitle, "")
            }
        End Function
    End Class

    ''' <summary>
    ''' Numeric fields are held as text so invalid input can be kept until TryConfirm validates it.
    ''' "(未选择)" is the text shown when there is no selection.
    ''' </summary>
    Public Class UnifyFormatFormState
        Public Property CurrentSelectionAddress As String = "(未选择)"
        Public Property SymbolMode As SymbolUnifyMode = SymbolUnifyMode.ToChinese
        Public Property TrimSpaces As Boolean = True
        Public Property RemoveAllSpaces As Boolean = False
        Public Property CleanLineBreaks As Boolean = False
        Public Property UnifyDigitsToEnglish As Boolean = False
        Public Property KeepDecimalPlaces As Boolean = False
        Public Property DecimalPlacesText As String = "2"
        Public Property UnifyFont As Boolean = True
        Public Property FontName As String = "微软雅黑"
        Public Property UnifyFontSize As Boolean = True
        Public Property FontSizeText As String = "10"
        Public Property SmartAlignment As Boolean = False
        Public Property HeaderRowCountText As String = "1"
    End Class

End Namespace
