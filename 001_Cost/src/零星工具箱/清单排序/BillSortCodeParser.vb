' Validates a bill code and splits it into a nine-digit prefix and optional numeric suffix, which
' ProcessArea uses to group and sort.
Namespace 零星工具箱.清单排序
Public NotInheritable Class BillSortCodeParser
    Private Sub New()
    End Sub

    ''' <summary>
    ''' 识别九位或十二位数字编码，拆出九位前缀；十二位编码再取出后三位。
    ''' 解析本身不修改输入文本。
    ''' </summary>
    Public Shared Function TryParse(input As String, ByRef codeInfo As BillSortCodeInfo) As Boolean
        codeInfo = Nothing
        If input Is Nothing Then
            Return False
        End If

        Dim text As String = input.Trim()
        ' Surrounding whitespace is ignored; any other length, such as an 11-digit value, is
        ' rejected.
        If text.Length <> 9 AndAlso text.Length <> 12 Then
            Return False
        End If

        ' 清单编码首位固定为 0，不能只看长度。
        If Not text.StartsWith("0") Then
            Return False
        End If

        For i As Integer = 0 To text.Length - 1
            ' Comparing characters accepts only ASCII 0 to 9, so letters, signs, inner spaces or
            ' full-width digits all fail.
            If text(i) < "0"c OrElse text(i) > "9"c Then
                Return False
            End If
        Next

        codeInfo = New BillSortCodeInfo()
        If text.Length = 9 Then
            codeInfo.Prefix9 = text
            codeInfo.Suffix = Nothing
            Return True
        End If

        codeInfo.Prefix9 = text.Substring(0, 9)
        Dim suffix As Integer
        ' Example: 010101001012 gives prefix 010101001 and suffix 12.
        If Not Integer.TryParse(text.Substring(9, 3), suffix) Then
            codeInfo = Nothing
            Return False
        End If
        If suffix < 0 OrElse suffix > 999 Then
            codeInfo = Nothing
            Return False
        End If
        codeInfo.Suffix = suffix
        Return True
    End Function
End Class
End Namespace
