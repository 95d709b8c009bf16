' Pulls the first a*b or a*b*c number pattern out of free-form spec text with one precompiled
' regex, with no model involved. It returns the result as a Rectangle holding width, height and an
' optional thickness. TryExtractRectangle is the only entry point. It parses each captured group
' with the invariant culture, so a "." decimal separator works whatever the machine's locale is.
Imports System
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace 知识库.AI成本测算.Tools
    ''' <summary>
    ''' 规格文本的结构化抽取工具（规则 + 正则，不依赖 LLM）。
    ''' 典型输入："500*300"、"规格:500*300"、"500×320mm"。
    ''' </summary>
    Public NotInheritable Class DimensionExtractor

        ''' <summary>矩形截面 a*b（含可选厚度 c）。</summary>
        Public Class Rectangle
            Public Property Width As Double
            Public Property Height As Double
            Public Property Thickness As Double?
            Public Property MatchedText As String = ""
        End Class

        '   500*300   500×320   500x320   500X320
        ' 分隔符两侧允许空白；宽高可能是小数；第三位可选（厚度）。
        Private Shared ReadOnly RectPattern As New Regex(
            "(\d+(?:\.\d+)?)\s*[*×xX]\s*(\d+(?:\.\d+)?)(?:\s*[*×xX]\s*(\d+(?:\.\d+)?))?",
            RegexOptions.Compiled Or RegexOptions.CultureInvariant)

        Private Sub New()
        End Sub

        ''' <summary>
        ''' 尝试从规格文本中提取第一个 a*b(*c) 形态。无法匹配返回 Nothing。
        ''' </summary>
        Public Shared Function TryExtractRectangle(text As String) As Rectangle
            If String.IsNullOrWhiteSpace(text) Then Return Nothing

            ' Match finds only the leftmost occurrence, so in "规格:500*300 / 200*100" only 500*300
            ' is taken, and text such as a "规格:" prefix or an "mm" suffix is simply skipped.
            Dim m = RectPattern.Match(text)
            If Not m.Success Then Return Nothing

            Dim w As Double
            ' If either width or height fails to parse, the whole call returns Nothing rather than
            ' a partial rectangle.
            If Not Double.TryParse(m.Groups(1).Value, NumberStyles.Any, CultureInfo.InvariantCulture, w) Then Return Nothing
            Dim h As Double
            If Not Double.TryParse(m.Groups(2).Value, NumberStyles.Any, CultureInfo.InvariantCulture, h) Then Return Nothing

            Dim rect As New Rectangle With {
                .Width = w,
                .Height = h,
                .MatchedText = m.Value
            }

            Dim t As Double
            ' Thickness stays null when the third group is absent: "500×320mm" gives Width 500 and
            ' Height 320 with no Thickness, while "500*300*1.2" also sets Thickness to 1.2.
            If m.Groups(3).Success AndAlso Double.TryParse(m.Groups(3).Value, NumberStyles.Any, CultureInfo.InvariantCulture, t) Then
                rect.Thickness = t
            End If

            Return rect
        End Function
    End Class
End Namespace
