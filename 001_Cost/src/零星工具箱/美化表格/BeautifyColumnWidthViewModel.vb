' Holds the column-width form's raw input in State and turns it into confirmed page options. The
' form first pushes its control values in through UpdateFormState and UpdateSelectionAddress.
' TryConfirm then validates those values in a fixed order and returns the first failure it finds.
' ConfirmedOptions changes only when every check passes, so a rejected attempt leaves the previous
' confirmed options in place.
Imports Cost.零星工具箱.美化表格

Namespace 零星工具箱.美化表格

    Public Class BeautifyColumnWidthViewModel

        ''' <summary>
        ''' The mutable snapshot of form input. It is written only by the Update methods and read by
        ''' TryConfirm.
        ''' </summary>
        Public ReadOnly Property State As BeautifyColumnWidthFormState

        Public ReadOnly Property ConfirmedOptions As BeautifyColumnWidthOptions

        ''' <summary>
        ''' ConfirmedOptions starts as default options rather than Nothing, so it can be read before
        ''' any confirmation.
        ''' </summary>
        Public Sub New()
            Me.State = New BeautifyColumnWidthFormState()
            Me._confirmedOptions = New BeautifyColumnWidthOptions()
        End Sub

        Public Function GetSelectionDisplayText() As String
            Return "当前选择: " & If(State.CurrentSelectionAddress, "(未选择)")
        End Function

        ''' <summary>
        ''' Null, empty or whitespace-only addresses are stored as "(未选择)". As a result,
        ''' GetSelectionDisplayText falls back to its own placeholder only before the first update.
        ''' </summary>
        Public Sub UpdateSelectionAddress(address As String)
            Dim normalizedAddress As String = If(address, "").Trim()
            If normalizedAddress.Length = 0 Then
                normalizedAddress = "(未选择)"
            End If

            State.CurrentSelectionAddress = normalizedAddress
        End Sub

        ''' <summary>
        ''' Margin texts are stored exactly as given, apart from null becoming an empty string;
        ''' trimming and parsing wait until TryConfirm.
        ''' </summary>
        Public Sub UpdateFormState(orientationIndex As Integer,
                                   marginIndex As Integer,
                                   Optional useCustomMargins As Boolean = False,
                                   Optional leftMarginText As String = "",
                                   Optional rightMarginText As String = "",
                                   Optional topMarginText As String = "",
                                   Optional bottomMarginText As String = "",
                                   Optional headerMarginText As String = "",
                                   Optional footerMarginText As String = "")
            State.OrientationIndex = orientationIndex
            State.MarginIndex = marginIndex
            State.UseCustomMargins = useCustomMargins
            State.LeftMarginText = If(leftMarginText, "")
            State.RightMarginText = If(rightMarginText, "")
            State.TopMarginText = If(topMarginText, "")
            State.BottomMarginText = If(bottomMarginText, "")
            State.HeaderMarginText = If(headerMarginText, "")
            State.FooterMarginText = If(footerMarginText, "")
        End Sub

        Public Function TryConfirm() As BeautifyColumnWidthValidationResult
            ' Only 0 and 1 are accepted, matching the two orientation values the later enum cast
            ' relies on. For example, -1 means nothing was selected and fails here.
            If State.OrientationIndex < 0 OrElse State.OrientationIndex > 1 Then
                Return BeautifyColumnWidthValidationResult.Fail("请选择纸张方向。", "输入错误")
            End If

            ' Margin presets run from 0 to 2. An index of 3 or more, or -1, stops validation
            ' before any custom margin is parsed.
            If State.MarginIndex < 0 OrElse State.MarginIndex > 2 Then
                Return BeautifyColumnWidthValidationResult.Fail("请选择页边距。", "输入错误")
            End If

            ' These stay 0 when custom margins are off, so the resulting options then carry zero
            ' for every margin distance.
            Dim leftMarginCm As Double = 0
            Dim rightMarginCm As Double = 0
            Dim topMarginCm As Double = 0
            Dim bottomMarginCm As Double = 0
            Dim headerMarginCm As Double = 0
            Dim footerMarginCm As Double = 0

            ' The fields are checked left, right, top, bottom, header, then footer, and the first
            ' invalid one decides the error message.
            If State.UseCustomMargins Then
                If Not TryParseMarginCm(State.LeftMarginText, "左边距", leftMarginCm) Then
                    Return BeautifyColumnWidthValidationResult.Fail("请输入有效的左边距，单位 cm，范围 0 到 10。", "输入错误")
                End If

                If Not TryParseMarginCm(State.RightMarginText, "右边距", rightMarginCm) Then
                    Return BeautifyColumnWidthValidationResult.Fail("请输入有效的右边距，单位 cm，范围 0 到 10。", "输入错误")
                End If

                If Not TryParseMarginCm(State.TopMarginText, "上边距", topMarginCm) Then
                    Return BeautifyColumnWidthValidationResult.Fail("请输入有效的上边距，单位 cm，范围 0 到 10。", "输入错误")
                End If

                If Not TryParseMarginCm(State.BottomMarginText, "下边距", bottomMarginCm) Then
                    Return BeautifyColumnWidthValidationResult.Fail("请输入有效的下边距，单位 cm，范围 0 到 10。", "输入错误")
                End If

                If Not TryParseMarginCm(State.HeaderMarginText, "页眉", headerMarginCm) Then
                    Return BeautifyColumnWidthValidationResult.Fail("请输入有效的页眉距离，单位 cm，范围 0 到 10。", "输入错误")
                End If

                If Not TryParseMarginCm(State.FooterMarginText, "页脚", footerMarginCm) Then
                    Return BeautifyColumnWidthValidationResult.Fail("请输入有效的页脚距离，单位 cm，范围 0 到 10。", "输入错误")
                End If
            End If

            ' The indices are cast directly to the enum types, which depends on the range checks
            ' above.
            Dim newOptions As New BeautifyColumnWidthOptions With {
                .OrientationMode = CType(State.OrientationIndex, BeautifyColumnWidthOrientationMode),
                .MarginMode = CType(State.MarginIndex, BeautifyColumnWidthMarginMode),
                .UseCustomMargins = State.UseCustomMargins,
                .LeftMarginCm = leftMarginCm,
                .RightMarginCm = rightMarginCm,
                .TopMarginCm = topMarginCm,
                .BottomMarginCm = bottomMarginCm,
                .HeaderMarginCm = headerMarginCm,
                .FooterMarginCm = footerMarginCm
            }
            ' The field is assigned only here, after all checks, so a failed attempt never touches
            ' ConfirmedOptions.
            Me._confirmedOptions = newOptions.Clone()

            Return BeautifyColumnWidthValidationResult.Success(Me._confirmedOptions)
        End Function

        ''' <summary>
        ''' Returns False and sets value to 0 for empty, unparsable or out-of-range input. The
        ''' marginName argument does not affect the result.
        ''' </summary>
        Private Shared Function TryParseMarginCm(input As String, marginName As String, ByRef value As Double) As Boolean
            value = 0

            Dim normalizedInput As String = If(input, "").Trim()
            ' A full-width comma becomes a decimal point before parsing. For example, " 2，5 "
            ' trims to "2，5", becomes "2.5" and parses to 2.5.
            normalizedInput = normalizedInput.Replace("，", ".")

            If normalizedInput.Length = 0 Then
                Return False
            End If

            Dim parsedValue As Double = 0
            If Not Double.TryParse(normalizedInput, parsedValue) Then
                Return False
            End If

            ' Both ends are inclusive: 0 and 10 pass, while 10.01 and -0.5 fail.
            If parsedValue < 0 OrElse parsedValue > 10 Then
                Return False
            End If

            value = parsedValue
            Return True
        End Function
    End Class

End Namespace
