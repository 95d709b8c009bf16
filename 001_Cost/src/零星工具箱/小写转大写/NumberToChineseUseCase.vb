' Reads the active Excel selection, converts a numeric cell value into Chinese uppercase currency
' text, and writes text back to the selection. Each step returns a structured result for the entry
' layer to display. Selection reading and write-back go through
' NumberToChineseExcelSelectionHelper, while ChineseCurrencyConverter is a pure conversion of a
' Decimal amount. ConvertCurrentSelection checks for a selection and then for a numeric value
' before converting, and turns any conversion exception into an error result.
Imports System.Runtime.InteropServices.Marshal

Namespace 零星工具箱.小写转大写
    Public Enum NumberToChineseMessageKind
        None
        Information
        Warning
        [Error]
    End Enum

    ''' <summary>
    ''' 表示数字转大写执行完成后应该返回给入口层的结构化结果。
    ''' ReleaseVerb 只负责把它翻译成真实的弹窗、选区恢复或失败提示。
    ''' </summary>
    Public Class NumberToChineseOperationResult
        Public Property IsSuccess As Boolean
        Public Property ConvertedText As String = ""
        Public Property Message As String = ""
        Public Property Caption As String = ""
        Public Property MessageKind As NumberToChineseMessageKind = NumberToChineseMessageKind.None

        Public Shared Function Success(Optional convertedText As String = "") As NumberToChineseOperationResult
            Return New NumberToChineseOperationResult With {
                .IsSuccess = True,
                .ConvertedText = If(convertedText, "")
            }
        End Function

        ''' <summary>
        ''' Fail leaves ConvertedText empty and turns Nothing strings into empty text.
        ''' </summary>
        Public Shared Function Fail(message As String,
                                    caption As String,
                                    kind As NumberToChineseMessageKind) As NumberToChineseOperationResult
            Return New NumberToChineseOperationResult With {
                .IsSuccess = False,
                .Message = If(message, ""),
                .Caption = If(caption, ""),
                .MessageKind = kind
            }
        End Function
    End Class

    ''' <summary>
    ''' 表示界面层关心的最小选区状态。
    ''' 小窗口不直接读取当前 Application，而是先消费这份纯数据。
    ''' </summary>
    Public Class NumberToChineseSelectionInfo
        ''' <summary>
        ''' The defaults describe the no-selection case: placeholder address, no number, and - as
        ''' the source text.
        ''' </summary>
        Public Property HasSelection As Boolean = False
        Public Property SelectionAddress As String = "(无)"
        Public Property HasNumericValue As Boolean = False
        Public Property NumericValue As Decimal = 0D
        Public Property SourceValueText As String = "-"
    End Class

    ''' <summary>
    ''' 应用到案例层：先读取安全选区，再完成数字转中文大写或选区写回。
    ''' </summary>
    Public NotInheritable Class NumberToChineseUseCase
        Private Sub New()
        End Sub

        Public Shared Function ReadSelection(app As Microsoft.Office.Interop.Excel.Application) As NumberToChineseSelectionInfo
            Return NumberToChineseExcelSelectionHelper.ReadSelectionInfo(app)
        End Function

        Public Shared Function ReadSelection(target As Microsoft.Office.Interop.Excel.Range) As NumberToChineseSelectionInfo
            Return NumberToChineseExcelSelectionHelper.CreateSelectionInfo(target)
        End Function

        ''' <summary>
        ''' A missing selection and a non-numeric value are reported as information-level failures,
        ''' not errors, and are checked in that order.
        ''' </summary>
        Public Shared Function ConvertCurrentSelection(app As Microsoft.Office.Interop.Excel.Application) As NumberToChineseOperationResult
            Dim selectionInfo As NumberToChineseSelectionInfo = NumberToChineseExcelSelectionHelper.ReadSelectionInfo(app)
            If Not selectionInfo.HasSelection Then
                Return NumberToChineseOperationResult.Fail("请先选择一个单元格。", "提示", NumberToChineseMessageKind.Information)
            End If

            If Not selectionInfo.HasNumericValue Then
                Return NumberToChineseOperationResult.Fail("选中的单元格不是数字。", "提示", NumberToChineseMessageKind.Information)
            End If

            Try
                ' Any exception from the converter, such as an overflow when the integer part does
                ' not fit a Long, becomes an error result instead of propagating.
                Dim convertedText As String = ChineseCurrencyConverter.Convert(selectionInfo.NumericValue)
                Return NumberToChineseOperationResult.Success(convertedText)
            Catch ex As Exception
                Return NumberToChineseOperationResult.Fail("转换失败：" & ex.Message, "错误", NumberToChineseMessageKind.Error)
            End Try
        End Function

        Public Shared Function InsertConvertedText(app As Microsoft.Office.Interop.Excel.Application,
                                                    text As String) As NumberToChineseOperationResult
            Return NumberToChineseExcelSelectionHelper.InsertTextToSelection(app, text)
        End Function
    End Class

    ''' <summary>
    ''' 纯函数：只负责把 Decimal 金额转换为中文大写金额文本，不依赖 Excel。
    ''' </summary>
    Public NotInheritable Class ChineseCurrencyConverter
        Private Sub New()
        End Sub

        Public Shared Function Convert(number As Decimal) As String
            ' Zero returns early; every other value, including amounts below 1 yuan, goes through
            ' the digit loop or the 零 branch below.
            If number = 0 Then Return "零元整"

            Dim isNegative As Boolean = (number < 0)
            ' The sign is applied once at the end by prefixing 负, so the digit logic works only on
            ' the absolute value.
            Dim absNumber As Decimal = Math.Abs(number)

            Dim units As String() = {"零", "壹", "贰", "叁", "肆", "伍", "陆", "柒", "捌", "玖"}
            Dim scales As String() = {"", "拾", "佰", "仟"}
            Dim groups As String() = {"", "万", "亿", "兆"}

            Dim integerPart As Long = CLng(Math.Truncate(absNumber))
            ' Cents are rounded with Decimal's default banker's rounding, so 0.125 gives 12 and
            ' 0.135 gives 14. A remainder that rounds to 100 carries into the integer, so 0.999
            ' becomes 壹元整.
            Dim decimalPart As Integer = CInt(Math.Round((absNumber - integerPart) * 100))
            If decimalPart = 100 Then
                integerPart += 1
                decimalPart = 0
            End If

            Dim resultStr As String = ""

            ' An amount under 1 yuan still writes 零 before 元; for example, 0.5 gives 零元伍角.
            If integerPart = 0 Then
                resultStr = "零"
            Else
                Dim intStr As String = integerPart.ToString()
                Dim zeroFlag As Boolean = False
                Dim unitZeroFlag As Boolean = False

                ' Walks the digits from the most significant one. pos counts up from the units
                ' digit, scaleIndex picks 拾, 佰 or 仟 within a four-digit group, and groupIndex
                ' picks 万, 亿 or 兆.
                For i As Integer = 0 To intStr.Length - 1
                    Dim digit As Integer = Integer.Parse(intStr(i).ToString())
                    Dim pos As Integer = intStr.Length - i - 1
                    Dim scaleIndex As Integer = pos Mod 4
                    Dim groupIndex As Integer = pos \ 4

                    ' A zero writes no digit itself; zeroFlag defers a single 零 until the next
                    ' nonzero digit, so 1005 gives 壹仟零伍 and the trailing zeros of 500 leave no 零.
                    If digit = 0 Then
                        zeroFlag = True
                        ' A zero on a group's lowest digit still emits the group name once when
                        ' the group holds a nonzero digit, so 100000 gives 壹拾万元整 and 100005000
                        ' gives 壹亿零伍仟元整. unitZeroFlag blocks another group name until a
                        ' nonzero digit clears it.
                        If scaleIndex = 0 AndAlso groupIndex > 0 AndAlso Not unitZeroFlag AndAlso (integerPart \ CLng(10 ^ pos)) Mod 10000 <> 0 Then
                            resultStr &= groups(groupIndex)
                            unitZeroFlag = True
                        End If
                    Else
                        If zeroFlag Then
                            resultStr &= "零"
                            zeroFlag = False
                        End If
                        ' A nonzero digit clears unitZeroFlag, so a later all-zero stretch can
                        ' emit its group name again.
                        unitZeroFlag = False
                        resultStr &= units(digit) & scales(scaleIndex)

                        ' A nonzero digit on a group's lowest position carries the group name; for
                        ' example, 50000 gives 伍万.
                        If scaleIndex = 0 AndAlso groupIndex > 0 Then
                            resultStr &= groups(groupIndex)
                        End If
                    End If
                Next
            End If

            resultStr &= "元"

            ' 12.05 gives 壹拾贰元零伍分, where 零 stands in for the missing 角. 12.50 gives 壹拾贰元伍角, with
            ' no 分 and no 整.
            If decimalPart = 0 Then
                resultStr &= "整"
            Else
                Dim jiao As Integer = decimalPart \ 10
                Dim fen As Integer = decimalPart Mod 10

                If jiao > 0 Then
                    resultStr &= units(jiao) & "角"
                ElseIf fen > 0 Then
                    resultStr &= "零"
                End If

                If fen > 0 Then
                    resultStr &= units(fen) & "分"
                End If
            End If

            ' For example, -3 gives 负叁元整.
            If isNegative Then
                resultStr = "负" & resultStr
            End If

            Return resultStr
        End Function
    End Class

    ''' <summary>
    ''' 小写转大写窗口当前可展示的前端状态。
    ''' </summary>
    Public Class NumberToChineseFormState
        ''' <summary>
        ''' Mirrors the display fields of NumberToChineseSelectionInfo plus the converted text, with
        ''' the same defaults.
        ''' </summary>
        Public Property CurrentSelectionAddress As String = "(无)"
        Public Property SourceValueText As String = "-"
        Public Property HasNumericValue As Boolean = False
        Public Property ConvertedText As String = ""
    End Class
End Namespace
