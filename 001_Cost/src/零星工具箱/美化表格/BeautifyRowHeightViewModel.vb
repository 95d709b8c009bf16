' Holds the row-height form's input and validates it into confirmed options. The form pushes
' trimmed text in through UpdateFormState, and then TryConfirm parses the increment and the start
' row in that order. A valid result replaces ConfirmedOptions; a failed result names the offending
' field so the form can point to it.
Imports Cost.零星工具箱.美化表格

Namespace 零星工具箱.美化表格

    Public Class BeautifyRowHeightViewModel
        Public ReadOnly Property State As BeautifyRowHeightFormState
        Public ReadOnly Property ConfirmedOptions As BeautifyRowHeightOptions

        Public Sub New()
            Me.State = New BeautifyRowHeightFormState()
            Me._confirmedOptions = New BeautifyRowHeightOptions()
        End Sub

        Public Function GetSelectionDisplayText() As String
            Return "当前选区: " & If(State.CurrentSelectionAddress, "(无)")
        End Function

        Public Sub UpdateSelectionAddress(address As String)
            Dim normalizedAddress As String = If(address, "").Trim()
            If normalizedAddress.Length = 0 Then
                normalizedAddress = "(无)"
            End If

            State.CurrentSelectionAddress = normalizedAddress
        End Sub

        ''' <summary>
        ''' Both texts are trimmed when stored, so TryConfirm parses "  3 " as 3. HandleOverflow
        ''' defaults to True when the caller omits it.
        ''' </summary>
        Public Sub UpdateFormState(incrementText As String, startRowText As String, Optional handleOverflow As Boolean = True)
            State.IncrementText = If(incrementText, "").Trim()
            State.StartRowText = If(startRowText, "").Trim()
            State.HandleOverflow = handleOverflow
        End Sub

        Public Function TryConfirm() As BeautifyRowHeightValidationResult
            Dim incrementValue As Double = 0
            ' The increment must be strictly positive: "0" and "-1" fail, while "0.5" passes.
            ' Parsing follows the current culture's number format.
            If Not Double.TryParse(State.IncrementText, incrementValue) OrElse incrementValue <= 0 Then
                Return BeautifyRowHeightValidationResult.Fail("请输入大于 0 的有效数字。", "输入错误", BeautifyRowHeightInputField.Increment)
            End If

            Dim startRow As Integer = 0
            ' The start row must be a whole number of 1 or more. For example, "1.5" fails the
            ' integer parse and "0" fails the bound.
            If Not Integer.TryParse(State.StartRowText, startRow) OrElse startRow <= 0 Then
                Return BeautifyRowHeightValidationResult.Fail("请输入大于 0 的有效起始行。", "输入错误", BeautifyRowHeightInputField.StartRow)
            End If

            Dim newOptions As New BeautifyRowHeightOptions With {
                .IncrementValue = incrementValue,
                .StartRow = startRow,
                .HandleOverflow = State.HandleOverflow
            }
            ' Reached only after both checks pass, so a rejected input keeps the earlier confirmed
            ' options.
            Me._confirmedOptions = newOptions.Clone()

            Return BeautifyRowHeightValidationResult.Success(Me._confirmedOptions)
        End Function
    End Class

End Namespace
