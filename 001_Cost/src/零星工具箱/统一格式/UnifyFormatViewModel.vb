' Keeps the dialog's raw input in a state object, validates it into typed options on confirm, and
' remembers the last confirmed copy. The dialog is expected to push its control values through
' UpdateFormState before calling TryConfirm; otherwise validation reads older state. Selection
' updates only change the address text shown to the user. Every options object handed out is a
' fresh clone, so callers cannot change the stored confirmation.
Option Strict On
Option Explicit On

Namespace 零星工具箱.统一格式

    Public Class UnifyFormatViewModel

        ''' <summary>
        ''' The shared list is returned by AvailableFonts as a copy, so a caller editing the array
        ''' cannot change it for other instances.
        ''' </summary>
        Private Shared ReadOnly _availableFonts As String() = {"微软雅黑", "宋体", "黑体", "Arial"}
        ''' <summary>
        ''' Set only by a successful TryConfirm and Nothing until then.
        ''' </summary>
        Private _confirmedOptions As UnifyFormatOptions

        Public ReadOnly Property State As UnifyFormatFormState = New UnifyFormatFormState()
        Public ReadOnly Property AvailableFonts As String()
            Get
                Return DirectCast(_availableFonts.Clone(), String())
            End Get
        End Property

        Public ReadOnly Property ConfirmedOptions As UnifyFormatOptions
            Get
                ' Before any confirmation this returns a clone of the default options.
                Return If(_confirmedOptions, New UnifyFormatOptions()).Clone()
            End Get
        End Property

        Public Sub UpdateSelection(info As UnifyFormatSelectionInfo)
            Dim resolvedInfo = If(info, New UnifyFormatSelectionInfo())
            ' A null info object or a blank address shows "(未选择)".
            State.CurrentSelectionAddress = If(String.IsNullOrWhiteSpace(resolvedInfo.SelectionAddress), "(未选择)", resolvedInfo.SelectionAddress)
        End Sub

        Public Function GetSelectionDisplayText() As String
            Return "当前选区: " & If(State.CurrentSelectionAddress, "(未选择)")
        End Function

        Public Sub UpdateFormState(symbolMode As SymbolUnifyMode,
                                   trimSpaces As Boolean,
                                   removeAllSpaces As Boolean,
                                   cleanLineBreaks As Boolean,
                                   unifyDigitsToEnglish As Boolean,
                                   keepDecimalPlaces As Boolean,
                                   decimalPlacesText As String,
                                   unifyFont As Boolean,
                                   fontName As String,
                                   unifyFontSize As Boolean,
                                   fontSizeText As String,
                                   smartAlignment As Boolean,
                                   headerRowCountText As String)
            State.SymbolMode = symbolMode
            State.TrimSpaces = trimSpaces
            State.RemoveAllSpaces = removeAllSpaces
            State.CleanLineBreaks = cleanLineBreaks
            State.UnifyDigitsToEnglish = unifyDigitsToEnglish
            State.KeepDecimalPlaces = keepDecimalPlaces
            ' Null becomes empty and whitespace is trimmed, so " 3 " is stored as "3". Empty text
            ' later fails parsing only if its option is enabled.
            State.DecimalPlacesText = If(decimalPlacesText, "").Trim()
            State.UnifyFont = unifyFont
            State.FontName = If(fontName, "").Trim()
            State.UnifyFontSize = unifyFontSize
            State.FontSizeText = If(fontSizeText, "").Trim()
            State.SmartAlignment = smartAlignment
            State.HeaderRowCountText = If(headerRowCountText, "").Trim()
        End Sub

        ''' <summary>
        ''' Only enabled options are validated, and the checks run in order, returning the first
        ''' failure. Text for a disabled option is ignored and its default is kept. For example,
        ''' with KeepDecimalPlaces on, "11" fails, while "3" sets DecimalPlaces to 3.
        ''' </summary>
        Public Function TryConfirm() As UnifyFormatValidationResult
            Dim options As New UnifyFormatOptions() With {
                .SymbolMode = State.SymbolMode,
                .TrimSpaces = State.TrimSpaces,
                .RemoveAllSpaces = State.RemoveAllSpaces,
                .CleanLineBreaks = State.CleanLineBreaks,
                .UnifyDigitsToEnglish = State.UnifyDigitsToEnglish,
                .KeepDecimalPlaces = State.KeepDecimalPlaces,
                .UnifyFont = State.UnifyFont,
                .FontName = State.FontName,
                .UnifyFontSize = State.UnifyFontSize,
                .SmartAlignment = State.SmartAlignment
            }

            If options.KeepDecimalPlaces Then
                Dim decimalPlaces As Integer
                ' The accepted range is 0 to 10 inclusive; non-numeric text fails here too.
                If Not Integer.TryParse(State.DecimalPlacesText, decimalPlaces) OrElse decimalPlaces < 0 OrElse decimalPlaces > 10 Then
                    Return UnifyFormatValidationResult.Fail("请输入有效的小数位数（0~10）。", "输入错误")
                End If
                options.DecimalPlaces = decimalPlaces
            End If

            ' A blank font name matters only when font unification is on.
            If options.UnifyFont AndAlso String.IsNullOrWhiteSpace(options.FontName) Then
                Return UnifyFormatValidationResult.Fail("请选择要统一的字体。", "输入错误")
            End If

            If options.UnifyFontSize Then
                Dim fontSize As Double
                ' Parsing follows the current culture, so "10.5" gives 10.5 in a culture that uses
                ' a dot as the decimal separator. Zero and negative sizes fail.
                If Not Double.TryParse(State.FontSizeText, fontSize) OrElse fontSize <= 0 Then
                    Return UnifyFormatValidationResult.Fail("请输入有效的字号（大于0）。", "输入错误")
                End If
                options.FontSize = fontSize
            End If

            If options.SmartAlignment Then
                Dim headerRowCount As Integer
                ' Zero header rows is allowed, and no upper limit is checked.
                If Not Integer.TryParse(State.HeaderRowCountText, headerRowCount) OrElse headerRowCount < 0 Then
                    Return UnifyFormatValidationResult.Fail("请输入有效的表头行数（>=0）。", "输入错误")
                End If
                options.HeaderRowCount = headerRowCount
            End If

            ' The stored copy and the copy cloned by Success are separate, so a caller editing the
            ' returned options leaves ConfirmedOptions unchanged.
            _confirmedOptions = options.Clone()
            Return UnifyFormatValidationResult.Success(options)
        End Function

    End Class

End Namespace
