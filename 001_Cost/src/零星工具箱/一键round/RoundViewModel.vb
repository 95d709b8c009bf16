' Holds the Round dialog's editable text and checkbox state and turns it into validated options on
' confirm, without touching Excel or controls. ApplySettings seeds both the display state and the
' last confirmed options, and UpdateFormState mirrors user edits. TryConfirm parses that mirrored
' text and replaces the confirmed options only when it is valid.
Namespace 零星工具箱.一键round
    ''' <summary>
    ''' RoundViewModel 是一键 Round 的表示层状态机。
    ''' 它只维护前端状态与显示文本，不直接访问 Excel 或 WinForms 控件。
    ''' </summary>
    Public Class RoundViewModel
        Public ReadOnly Property State As RoundFormState = New RoundFormState()
        ''' <summary>
        ''' 最近一次确认通过的一组 Round 选项。
        ''' 它的意义是把“输入完成”转成“可执行选项”，避免确认事件携带松散字段后再在 Form 里二次拼装。
        ''' </summary>
        Private _confirmedOptions As RoundOptions = New RoundOptions()
        Public ReadOnly Property ConfirmedOptions As RoundOptions
            Get
                Return _confirmedOptions
            End Get
        End Property

        Public Function GetSelectionDisplayText() As String
            ' The If covers a Nothing assigned directly to State, since UpdateSelectionAddress
            ' itself never stores Nothing.
            Return "当前选区: " & If(State.CurrentSelectionAddress, "(无)")
        End Function

        Public Sub UpdateSelectionAddress(address As String)
            ' Nothing or whitespace-only input becomes the (无) placeholder; other addresses are
            ' stored trimmed.
            Dim normalizedAddress As String = If(address, "").Trim()
            If normalizedAddress.Length = 0 Then
                normalizedAddress = "(无)"
            End If

            State.CurrentSelectionAddress = normalizedAddress
        End Sub

        Public Sub ApplySettings(options As RoundOptions)
            ' Copied on the way in and again when stored, so the caller's object, the display
            ' values and _confirmedOptions never share an instance.
            Dim normalized As RoundOptions = If(options, New RoundOptions()).Clone()
            State.DigitsText = normalized.Digits.ToString()
            State.UseFormulaMode = normalized.UseFormulaMode
            _confirmedOptions = normalized.Clone()
        End Sub

        Public Sub UpdateFormState(digitsText As String, useFormulaMode As Boolean)
            State.DigitsText = (If(digitsText, "")).Trim()
            State.UseFormulaMode = useFormulaMode
        End Sub

        ''' <summary>
        ''' 把“用户点下确认”转换成“可执行选项”或“清晰的拒绝原因”。
        ''' 这一步必须停在 ViewModel 中，确保校验语义不泄漏到 Form 或 Excel。
        ''' </summary>
        Public Function TryConfirm() As RoundValidationResult
            Dim digits As Integer
            ' Accepts 0 to 15, so "16", "-1" or "2.5" are rejected; on rejection _confirmedOptions
            ' keeps its previous value.
            If Not Integer.TryParse(State.DigitsText, digits) OrElse digits < 0 OrElse digits > 15 Then
                Return RoundValidationResult.Fail("请输入 0-15 的整数位数。", "输入错误")
            End If

            _confirmedOptions = New RoundOptions With {
                .Digits = digits,
                .UseFormulaMode = State.UseFormulaMode
            }

            ' Success copies the options, so the returned Options is a different instance from
            ' ConfirmedOptions with equal values.
            Return RoundValidationResult.Success(_confirmedOptions)
        End Function
    End Class
End Namespace
