' Parses construction bill-of-quantities spec text and candidate spec-constraint text into
' comparable numbers, then judges whether a bill item fits a candidate. InferContext picks a
' context from the item name and feature. ParseBillSpec uses that context to derive width, height,
' thickness, diameter, perimeter, area and airflow from the bill spec. ParseConstraint turns
' candidate text into a normalized key, an operator and bounds. Evaluate pairs the two and returns
' satisfied, violated or unknown. Lengths are compared in mm, areas in mm² and airflow in m³/h.
Option Strict On
Option Explicit On
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports Cost.知识库.AI成本测算.Tools

Namespace 知识库.AI成本测算

    ''' <summary>
    ''' 规格约束匹配引擎。
    ''' 把两端规格拆成结构化语义对象：清单规格(BillSpecValues)与候选规格(SpecConstraint)，
    ''' 再由 Evaluate 做三态判定（satisfied / violated / unknown）。
    ''' </summary>
    Friend NotInheritable Class SpecConstraintEngine

        ''' <summary>
        ''' The private constructor blocks instances, so every member is reached through the class
        ''' name.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>清单上下文：用于派生截面/面板/开口口径。</summary>
        Public Enum SpecContextKind
            ''' <summary>
            ''' Unknown is also the default context of BillSpecValues and what InferContext returns
            ''' for empty text or no keyword hit.
            ''' </summary>
            Unknown = 0
            HvacCrossSection = 1   ' 防火阀/排烟阀/风阀/风管/消声器/静压箱
            OpeningRect = 2        ' 门/窗/洞口
            Tile = 3               ' 瓷砖/石材
            Pipe = 4               ' 管材
            Wall = 5               ' 墙
            Slab = 6               ' 楼板/天花
        End Enum

        ''' <summary>清单规格解析结果：所有派生量 + 原始值 + 溯源说明。</summary>
        Public Class BillSpecValues
            Public Property Raw As String = ""
            Public Property Context As SpecContextKind = SpecContextKind.Unknown
            ''' <summary>
            ''' Set once any quantity has been derived, airflow included; Evaluate treats an
            ''' unparsed bill as unknown rather than violated.
            ''' </summary>
            Public Property IsParsed As Boolean
            ''' <summary>
            ''' Lengths are in mm and Area is in mm², the same units NormalizeToMm gives candidate
            ''' values.
            ''' </summary>
            Public Property Width As Double?
            Public Property Height As Double?
            Public Property Thickness As Double?
            Public Property Diameter As Double?
            Public Property Perimeter As Double?
            Public Property Area As Double?
            ''' <summary>
            ''' A human-readable trace of how the values were derived, meant for display only;
            ''' nothing in the evaluation logic reads it.
            ''' </summary>
            Public Property Explain As String = ""

            ''' <summary>
            ''' 通用派生参数字典，键与各标准 constraint key 对齐，
            ''' 当前主要承载 "airflow"（m³/h）。可按需扩展其它 key。
            ''' </summary>
            Public ReadOnly Property Params As Dictionary(Of String, Double) =
                New Dictionary(Of String, Double)(StringComparer.Ordinal)
        End Class

        ''' <summary>候选规格约束：比较算子 + 约束值（mm 归一）。</summary>
        Public Class SpecConstraint
            Public Property Raw As String = ""
            ''' <summary>
            ''' True for wildcard text and for any constraint that produced a key and an operator;
            ''' Evaluate returns unknown for anything left false.
            ''' </summary>
            Public Property IsParsed As Boolean
            ''' <summary>约束键，已归一为与 BillSpecValues 一致的标准 key，例如 "perimeter" / "area" / "diameter" / "width" / "height" / "thickness" / "airflow"。</summary>
            Public Property Key As String = ""
            ''' <summary>算子：le / lt / ge / gt / eq / range</summary>
            Public Property Op As String = ""
            ''' <summary>
            ''' Single-sided operators (le, lt, ge, gt, eq) store their only bound here; ValueMax is
            ''' filled only when Op is "range".
            ''' </summary>
            Public Property ValueMin As Double?
            Public Property ValueMax As Double?
            ''' <summary>
            ''' By default a range is half-open [min, max); a "(含…)" clause in the text can close
            ''' the right end instead.
            ''' </summary>
            Public Property InclusiveLeft As Boolean = True
            Public Property InclusiveRight As Boolean = False
            ''' <summary>
            ''' A normalized description built after unit conversion, for example "perimeter ≤ 2200
            ''' mm".
            ''' </summary>
            Public Property Display As String = ""
            ''' <summary>通配规格（如"各种规格"），对任何清单规格均适用。</summary>
            Public Property IsWildcard As Boolean
        End Class

        ''' <summary>
        ''' 三态判定结果。IsSatisfied/IsViolated 为便捷属性，
        ''' Verdict 为字符串 "satisfied" / "violated" / "unknown"。
        ''' </summary>
        Public Class EvaluationResult
            ''' <summary>
            ''' Stays "unknown" unless Evaluate reaches a comparison or a wildcard, so callers must
            ''' test IsSatisfied and IsViolated separately.
            ''' </summary>
            Public Property Verdict As String = "unknown"
            Public Property Detail As String = ""
            Public ReadOnly Property IsSatisfied As Boolean
                Get
                    Return String.Equals(Verdict, "satisfied", StringComparison.Ordinal)
                End Get
            End Property
            Public ReadOnly Property IsViolated As Boolean
                Get
                    Return String.Equals(Verdict, "violated", StringComparison.Ordinal)
                End Get
            End Property
        End Class

        ''' <summary>
        ''' 根据清单项名称+特征推断所属上下文。
        ''' 例：名称含"防火阀/排烟阀/风阀/风管" → HvacCrossSection
        ''' </summary>
        Public Shared Function InferContext(itemName As String, Optional itemFeature As String = "") As SpecContextKind
            ' Name and feature are joined with a space and lowercased, so Latin tokens like "DN"
            ' or "PVC" match their lowercase keywords.
            Dim ctx As String = (If(itemName, "") & " " & If(itemFeature, "")).ToLowerInvariant()
            ' Unreachable in practice, because the joined string always holds at least the
            ' separating space; blank input falls through to Unknown at the end instead.
            If ctx.Length = 0 Then Return SpecContextKind.Unknown

            ' Checks run in a fixed order and the first hit wins, so an HVAC keyword beats every
            ' later category even when wall or door words also appear.
            If ContainsAny(ctx, "防火阀", "排烟阀", "风阀", "风管", "消声器", "静压箱",
                            "软接") Then
                Return SpecContextKind.HvacCrossSection
            End If
            If ContainsAny(ctx, "瓷砖", "地砖", "面砖", "釉面砖", "大理石", "石材",
                            "饰面砖") Then
                Return SpecContextKind.Tile
            End If
            ' "阀门" is excluded so that valve items, which contain the character "门", are not taken
            ' as door openings.
            If ContainsAny(ctx, "门", "窗", "洞口", "卷帘") AndAlso Not ContainsAny(ctx, "阀门") Then
                Return SpecContextKind.OpeningRect
            End If
            ' A bare "管" counts as a pipe only alongside a diameter marker, so a word that merely
            ' contains that character does not qualify without one.
            If ContainsAny(ctx, "钢管", "管道", "pvc管", "pe管", "镀锌管") OrElse
               (ContainsAny(ctx, "管") AndAlso ContainsAny(ctx, "dn", "φ", "ф")) Then
                Return SpecContextKind.Pipe
            End If
            If ContainsAny(ctx, "墙", "砌块", "抹灰", "砖墙") Then
                Return SpecContextKind.Wall
            End If
            If ContainsAny(ctx, "楼板", "天花", "屋面板") Then
                Return SpecContextKind.Slab
            End If

            Return SpecContextKind.Unknown
        End Function

        ''' <summary>
        ''' 解析清单规格 → 派生参数。
        ''' HvacCrossSection: 500*320 → 周长=1640，截面积=160000；消声器100*80*1000 → 宽100/高80/厚1000。
        ''' </summary>
        ''' <summary>
        ''' 同时识别规格文本中的风量声明（送风量/排风量/风量 等标签或单位词），
        ''' 沉淀为 <c>Params("airflow")</c>（m³/h）。
        ''' </summary>
        Public Shared Function ParseBillSpec(specText As String, context As SpecContextKind) _
                As BillSpecValues
            ' Raw and Context are recorded even when nothing can be parsed, so callers always get
            ' an object back and never Nothing.
            Dim result As New BillSpecValues With {
                .Raw = If(specText, ""),
                .Context = context
            }
            ' Blank spec text returns with IsParsed False, which Evaluate reports as unknown.
            If String.IsNullOrWhiteSpace(specText) Then Return result

            ' Lowercasing here lets the later patterns use lowercase tokens such as "dn", "x" and
            ' "m3/h" for any input casing.
            Dim text = specText.Trim().ToLowerInvariant()

            ' —— 先抓通用风量声明，与 context 无关 ——
            Dim airflow = ExtractAirflow(text)
            ' Airflow is captured before any shape parsing, and it stays in Params even when a
            ' later branch returns early with dimensions.
            If airflow.HasValue Then
                result.Params("airflow") = airflow.Value
                result.IsParsed = True
            End If

            ' —— 管径（Pipe 上下文优先）—— phi/ф/dn 任意前缀
            If context = SpecContextKind.Pipe Then
                ' "DN25" gives diameter 25. The value is taken as written, with no unit
                ' conversion.
                Dim mDia = Regex.Match(text, "(dn|φ|ф|d)\s*(\d+(?:\.\d+)?)")
                Dim dia As Double
                If mDia.Success AndAlso Double.TryParse(mDia.Groups(2).Value,
                                NumberStyles.Any, CultureInfo.InvariantCulture, dia) Then
                    result.Diameter = dia
                    result.IsParsed = True
                    result.Explain = $"管径 DN={dia.ToString("0.##")}mm"
                    ' Returning early means a pipe spec never also fills width/height, even if it
                    ' contains a "*" pattern.
                    Return result
                End If
            End If

            ' —— HVAC 截面：通过 PerimeterTool 统一派生 ——
            '    触发条件：context（由 InferContext 从 ItemName/Feature 推得）为 HvacCrossSection，
            '    且 PerimeterTool 能从规格文本解析出截面。
            If context = SpecContextKind.HvacCrossSection Then
                ' The section is derived by PerimeterTool from the Tools namespace. Its Meta
                ' dictionary is read below for width, height and area, and optionally thickness.
                Dim hvacCall = PerimeterTool.Invoke(text)
                If hvacCall IsNot Nothing AndAlso hvacCall.Success Then
                    Dim hvacWidth = CDbl(hvacCall.Meta("width"))
                    Dim hvacHeight = CDbl(hvacCall.Meta("height"))
                    result.Width = hvacWidth
                    result.Height = hvacHeight
                    result.Perimeter = CDbl(hvacCall.Value)
                    result.Area = CDbl(hvacCall.Meta("area"))
                    ' Thickness is optional in the tool's metadata, so it is read through
                    ' TryGetValue instead of direct indexing.
                    Dim tObj As Object = Nothing
                    If hvacCall.Meta.TryGetValue("thickness", tObj) AndAlso tObj IsNot Nothing Then
                        result.Thickness = CDbl(tObj)
                    End If
                    result.IsParsed = True
                    result.Explain = hvacCall.Explain
                    If airflow.HasValue Then
                        result.Explain &= $"；风量={airflow.Value.ToString("0.##")} m³/h"
                    End If
                    ' A successful HVAC parse skips the generic multiplication pattern below. If
                    ' PerimeterTool fails, control falls through to that pattern.
                    Return result
                End If
            End If

            ' —— 2/3 数字乘号形式（300*320 / 300*320*100 / 1500*2000*120）——
            '    支持"宽*高"或"宽*高*厚"两种形式，用于所有有乘号表达的规格。
            '    三数：宽 × 高 × 厚。
            Dim mXY = Regex.Match(text, "(\d+(?:\.\d+)?)\s*[*×x]\s*(\d+(?:\.\d+)?)(?:\s*[*×x]\s*(\d+(?:\.\d+)?))?")
            ' The separator may be "*", "×" or a Latin "x". "100*80*1000" gives width 100, height
            ' 80, thickness 1000, perimeter 2×(100+80)=360 and area 8000 mm².
            Dim w As Double, h As Double
            If mXY.Success AndAlso
               Double.TryParse(mXY.Groups(1).Value, NumberStyles.Any, CultureInfo.InvariantCulture, w) AndAlso
               Double.TryParse(mXY.Groups(2).Value, NumberStyles.Any, CultureInfo.InvariantCulture, h) Then
                result.Width = w
                result.Height = h
                Dim thick As Double
                If mXY.Groups(3).Success AndAlso Double.TryParse(mXY.Groups(3).Value, NumberStyles.Any,
                                CultureInfo.InvariantCulture, thick) Then
                    result.Thickness = thick
                End If
                ' Perimeter and area come from the first two numbers only. A third number is kept
                ' as thickness and never enters these formulas.
                result.Perimeter = (w + h) * 2.0
                result.Area = w * h
                result.IsParsed = True
                ' 根据上下文调整 Explain，避免在不相关上下文下误作截面计算
                Select Case context
                    ' For openings and tiles the area is also shown in m². For 1500*2100 that is
                    ' 3,150,000 mm² = 3.15 m², and the perimeter is 7200 mm.
                    Case SpecContextKind.OpeningRect, SpecContextKind.Tile
                        result.Explain = String.Format(CultureInfo.InvariantCulture,
                            "{0}×{1}mm → 面积={2}mm²（{3:0.###}m²），周长={4}mm",
                            w, h, result.Area, result.Area / 1000000.0, result.Perimeter)
                    Case Else
                        result.Explain = String.Format(CultureInfo.InvariantCulture,
                            "{0}×{1}mm → 派生：周长={2}mm，面积={3}mm²（上下文不明，供参考）",
                            w, h, result.Perimeter, result.Area)
                End Select
                If airflow.HasValue Then
                    result.Explain &= $"；风量={airflow.Value.ToString("0.##")} m³/h"
                End If
                ' In any context but Pipe, a multiplication match always ends the parse here, so a
                ' following "厚" clause is not read.
                Return result
            End If

            ' —— 厚度（单数字 + "厚/t"，如"厚100"）——
            Dim mT = Regex.Match(text, "(?:厚|t)\s*[=＝]?\s*(\d+(?:\.\d+)?)")
            ' Matches "厚100", "t=100" or "t＝100". Only the first such occurrence is used.
            Dim thick_val As Double
            If mT.Success AndAlso Double.TryParse(mT.Groups(1).Value, NumberStyles.Any,
                            CultureInfo.InvariantCulture, thick_val) Then
                result.Thickness = thick_val
                result.IsParsed = True
                result.Explain = $"厚度={thick_val.ToString("0.##")}mm"
                Return result
            End If

            ' 如果只识别到风量但没有主尺寸，也算解析成功（至少能用风量排序）
            If result.IsParsed AndAlso String.IsNullOrEmpty(result.Explain) AndAlso airflow.HasValue Then
                ' With only airflow found, the bill can still be judged against airflow
                ' constraints, although every dimension constraint returns unknown.
                result.Explain = $"风量={airflow.Value.ToString("0.##")} m³/h"
            End If

            ' Reaching here without any match leaves IsParsed False and the Explain text empty.
            Return result
        End Function

        ''' <summary>
        ''' 从文本中提取"送风量/排风量/风量/新风量/处理风量"等标签 + 数字 + 单位。
        ''' 支持单位：m³/h, m3/h, cmh, m³/min, m3/min, l/s。统一归一到 m³/h。
        ''' </summary>
        Private Shared Function ExtractAirflow(text As String) As Double?
            ' Returns Nothing rather than zero when no declaration is found, so no airflow key is
            ' added to Params.
            If String.IsNullOrEmpty(text) Then Return Nothing
            ' The regex takes the leftmost match, so in "送风量5000" the longer label "送风量" is
            ' matched at its first character. The unit group is optional.
            Dim m = Regex.Match(text, "(风量|送风量|排风量|新风量|处理风量|空气量)\s*[:：=＝]?\s*(\d+(?:\.\d+)?)\s*(m³/h|m3/h|cmh|m³/min|m3/min|l/s)?",
                                RegexOptions.IgnoreCase)
            If Not m.Success Then Return Nothing
            Dim v As Double
            If Not Double.TryParse(m.Groups(2).Value, NumberStyles.Any, CultureInfo.InvariantCulture, v) Then
                Return Nothing
            End If
            ' The caller has already lowercased the text, and lowercasing again keeps the unit
            ' comparison independent of that.
            Dim unit = If(m.Groups(3).Success, m.Groups(3).Value.ToLowerInvariant(), "")
            ' 2 m³/min becomes 120 m³/h and 100 l/s becomes 360 m³/h. cmh, m³/h or no unit leaves
            ' the number as it is.
            Select Case unit
                Case "m³/min", "m3/min" : v = v * 60.0
                Case "l/s" : v = v * 3.6
                    ' m³/h / cmh / 无后缀：均按 m³/h 处理
            End Select
            Return v
        End Function

        ''' <summary>
        ''' 解析候选规格约束文本。归一到 key（mm/m²），生成算子 + 范围。
        ''' 支持：
        '''   "宽≤0.7m"
        '''   "周长≤2200mm"
        '''   "面积≤2.5m²" / "截面积≤1000000mm²"
        '''   "周长3600-5400mm(含5400mm)" / "宽1000-1400mm(含1400mm)"
        '''   "面积0.4-0.8m²(含0.8m²)"
        ''' </summary>
        Public Shared Function ParseConstraint(specText As String) As SpecConstraint
            ' Raw is kept even for unparseable text. Evaluate only reads Raw for wildcard details,
            ' and every other path needs IsParsed.
            Dim result As New SpecConstraint With {.Raw = If(specText, "")}
            If String.IsNullOrWhiteSpace(specText) Then Return result

            ' Trimming before the wildcard test lets padded text such as " 各种规格 " match exactly.
            Dim raw = specText.Trim()

            ' —— 通配规格（"各种规格"/"通用"/"不限"等）识别为 Wildcard ——
            '     用途：候选规格写"各种规格"时，任何清单规格都应判为 satisfied（满足约束）。
            '     注意：该识别只针对候选侧 CandidateSpec；清单侧 BillSpecValues 的通配概念已由 IsParsed=False 隐含处理。
            If IsWildcardSpec(raw) Then
                ' Wildcards set no Key or Op. Evaluate handles them before it reads either field.
                result.IsParsed = True
                result.IsWildcard = True
                result.Display = "各种规格（通配：任何清单规格均适用）"
                Return result
            End If

            ' Full-width and ASCII comparison forms fold to single symbols, and "至"/"到" and long
            ' dashes become "-". This way "周长3600至5400mm" reaches the same range pattern as
            ' "周长3600-5400mm".
            Dim t = raw.Replace("＞", ">").Replace("＜", "<").Replace("＝", "=").
                        Replace("≦", "≤").Replace("≧", "≥").
                        Replace("<=", "≤").Replace(">=", "≥").
                        Replace("（", "(").Replace("）", ")").
                        Replace("～", "~").Replace("—", "-").Replace("–", "-").
                        Replace("至", "-").Replace("到", "-")

            ' 先尝试直接识别无字段名的管径范围，避免"D80-100"匹配到 d=0.08 mm 这种离谱值。
            If TryParseDirectDiameterConstraint(t, result) Then
                ' Direct diameter forms are handled separately because their values carry no unit
                ' and go through no key-map lookup.
                Return result
            End If

            ' "DN≤50" fails every direct-diameter pattern, because "≤" sits between the prefix and
            ' the number. It lands here, where "dn" is detected and the comparison regex below
            ' yields le 50.
            Dim candidateKey = DetectKeyToken(t)
            ' Text with no known field name returns unparsed, so Evaluate reports unknown.
            If String.IsNullOrEmpty(candidateKey) Then Return result
            ' 归一到与 BillSpecValues 一致的标准 key
            Dim key = ConstraintKeyMap(candidateKey)

            ' 范围
            Dim mR = Regex.Match(t, Regex.Escape(candidateKey) &
                                       "\s*(\d+(?:\.\d+)?)\s*[-~]\s*(\d+(?:\.\d+)?)\s*" &
                                       "(mm|m²|m2|m³/h|m3/h|m³/min|m3/min|m|㎡|cmh|l/s)?\s*(\(\s*含\s*(\d+(?:\.\d+)?)\s*(?:mm|m|m²|m2|㎡|m³/h|m3/h|cmh|m³/min|m3/min|l/s)?\s*\))?",
                                RegexOptions.IgnoreCase)
            ' The range regex: group 1 and group 2 are the bounds, group 3 the unit, group 4 the
            ' whole "(含…)" clause and group 5 its number.
            Dim vMin As Double, vMax As Double
            If mR.Success AndAlso
               Double.TryParse(mR.Groups(1).Value, NumberStyles.Any, CultureInfo.InvariantCulture, vMin) AndAlso
               Double.TryParse(mR.Groups(2).Value, NumberStyles.Any, CultureInfo.InvariantCulture, vMax) Then
                ' One unit applies to both bounds and to the included value. A unit written inside
                ' the parentheses is matched but not used.
                Dim unit = If(mR.Groups(3).Success, mR.Groups(3).Value, "")
                Dim nMin = NormalizeToMm(vMin, unit, key)
                Dim nMax = NormalizeToMm(vMax, unit, key)
                result.Key = key
                result.Op = "range"
                ' Bounds are reordered, so "5400-3600" gives the same interval as "3600-5400".
                result.ValueMin = Math.Min(nMin, nMax)
                result.ValueMax = Math.Max(nMin, nMax)
                ' 包边
                result.InclusiveLeft = True
                ' The default is [min, max). For "周长3600-5400mm(含5400mm)" the included value
                ' equals max, so the interval becomes (3600, 5400].
                result.InclusiveRight = False
                Dim incl As Double
                If mR.Groups(5).Success AndAlso
                   Double.TryParse(mR.Groups(5).Value, NumberStyles.Any,
                                    CultureInfo.InvariantCulture, incl) Then
                    Dim nIncl = NormalizeToMm(incl, unit, key)
                    ' The 0.01 tolerance absorbs floating error after unit scaling, for example
                    ' 0.8 m² scaled to 800000 mm².
                    If Math.Abs(nIncl - result.ValueMax.Value) < 0.01 Then
                        result.InclusiveRight = True
                        result.InclusiveLeft = False
                    End If
                    ' An included value equal to min closes the left end. When min equals max,
                    ' this runs after the max check and puts the left end back to closed.
                    If Math.Abs(nIncl - result.ValueMin.Value) < 0.01 Then
                        result.InclusiveLeft = True
                    End If
                End If
                result.IsParsed = True
                ' The display shows the interval after normalization. For example
                ' "面积0.4-0.8m²(含0.8m²)" reads area ∈ (400000, 800000] mm².
                result.Display = String.Format(CultureInfo.InvariantCulture, "{0} ∈ {1}{2}, {3}{4} {5}",
                    key, If(result.InclusiveLeft, "[", "("), result.ValueMin, result.ValueMax,
                    If(result.InclusiveRight, "]", ")"), UnitSuffix(key))
                Return result
            End If

            ' 单侧算子
            Dim mCmp = Regex.Match(t, Regex.Escape(candidateKey) &
                                       "\s*(≤|≥|<|>|=|不大于|不超过|以内|不小于|以上|小于|大于|等于)\s*(\d+(?:\.\d+)?)\s*(mm|m²|m2|m³/h|m3/h|m³/min|m3/min|m|㎡|cmh|l/s)?",
                                RegexOptions.IgnoreCase)
            ' The single-sided form is tried only after the range form fails. "宽≤0.7m" becomes
            ' width le 700, because the m-to-mm factor is 1000.
            If mCmp.Success Then
                Dim opRaw = mCmp.Groups(1).Value
                Dim v As Double
                If Double.TryParse(mCmp.Groups(2).Value, NumberStyles.Any, CultureInfo.InvariantCulture, v) Then
                    Dim unit = If(mCmp.Groups(3).Success, mCmp.Groups(3).Value, "")
                    Dim nV = NormalizeToMm(v, unit, key)
                    result.Key = key
                    ' Any word not listed in OpFromRaw gives an empty Op. The constraint still
                    ' counts as parsed, but Evaluate matches no case and returns unknown.
                    result.Op = OpFromRaw(opRaw)
                    result.ValueMin = nV
                    result.IsParsed = True
                    result.Display = String.Format(CultureInfo.InvariantCulture, "{0} {1} {2} {3}",
                        key, OpToSymbol(result.Op), nV, UnitSuffix(key))
                    Return result
                End If
            End If

            ' Reaching here means a field name was found but no range or comparison followed it,
            ' so the constraint stays unparsed.
            Return result
        End Function

        Private Shared Function TryParseDirectDiameterConstraint(text As String,
                                                                 target As SpecConstraint) As Boolean
            ' On any failure the target is left untouched, so ParseConstraint can go on to the
            ' keyed patterns with the same object.
            If String.IsNullOrWhiteSpace(text) OrElse target Is Nothing Then Return False

            ' The second bound may repeat the prefix, so both "DN80-100" and "DN80-DN100" give
            ' [80, 100) with the values used as written.
            Dim mRange = Regex.Match(
                text,
                "(?:dn|d|φ|ф)\s*(\d+(?:\.\d+)?)\s*[-~]\s*(?:(?:dn|d|φ|ф)\s*)?(\d+(?:\.\d+)?)\s*(\(\s*含\s*(?:(?:dn|d|φ|ф)\s*)?(\d+(?:\.\d+)?)\s*\))?",
                RegexOptions.IgnoreCase)
            Dim vMin As Double, vMax As Double
            If mRange.Success AndAlso
               Double.TryParse(mRange.Groups(1).Value, NumberStyles.Any, CultureInfo.InvariantCulture, vMin) AndAlso
               Double.TryParse(mRange.Groups(2).Value, NumberStyles.Any, CultureInfo.InvariantCulture, vMax) Then
                ' The key is set straight to "diameter" without ConstraintKeyMap, because the
                ' prefix alone marks the field.
                target.Key = "diameter"
                target.Op = "range"
                target.ValueMin = Math.Min(vMin, vMax)
                target.ValueMax = Math.Max(vMin, vMax)
                target.InclusiveLeft = True
                target.InclusiveRight = False

                Dim incl As Double
                If mRange.Groups(4).Success AndAlso
                   Double.TryParse(mRange.Groups(4).Value, NumberStyles.Any,
                                   CultureInfo.InvariantCulture, incl) Then
                    ' An If/ElseIf is used here, so when min equals max an included value matching
                    ' both gives (v, v]. ParseConstraint gives [v, v] in that case.
                    If Math.Abs(incl - target.ValueMax.Value) < 0.01 Then
                        target.InclusiveLeft = False
                        target.InclusiveRight = True
                    ElseIf Math.Abs(incl - target.ValueMin.Value) < 0.01 Then
                        target.InclusiveLeft = True
                    End If
                End If

                target.IsParsed = True
                target.Display = String.Format(CultureInfo.InvariantCulture, "{0} ∈ {1}{2}, {3}{4}",
                    target.Key, If(target.InclusiveLeft, "[", "("), target.ValueMin.Value, target.ValueMax.Value,
                    If(target.InclusiveRight, "]", ")")) & " " & UnitSuffix(target.Key)
                Return True
            End If

            ' Forms like "DN50及以下" or "DN100以上" are tried only after the range pattern fails.
            Dim mCmp = Regex.Match(
                text,
                "(?:dn|d|φ|ф)\s*(\d+(?:\.\d+)?)\s*(及以下|以下|以内|及以上|以上)",
                RegexOptions.IgnoreCase)
            Dim v As Double
            If mCmp.Success AndAlso
               Double.TryParse(mCmp.Groups(1).Value, NumberStyles.Any, CultureInfo.InvariantCulture, v) Then
                target.Key = "diameter"
                target.ValueMin = v
                ' Only 及以下, 以下 and 以内 mean le. The other two alternatives, 及以上 and 以上, give ge.
                target.Op = If(IsLowerOrEqualToken(mCmp.Groups(2).Value), "le", "ge")
                target.IsParsed = True
                target.Display = String.Format(CultureInfo.InvariantCulture, "{0} {1} {2} {3}",
                    target.Key, OpToSymbol(target.Op), v, UnitSuffix(target.Key))
                Return True
            End If

            ' The last fallback turns any remaining prefixed number, like "DN65", into an exact
            ' match.
            Dim mEq = Regex.Match(text, "(?:dn|d|φ|ф)\s*(\d+(?:\.\d+)?)", RegexOptions.IgnoreCase)
            If mEq.Success AndAlso
               Double.TryParse(mEq.Groups(1).Value, NumberStyles.Any, CultureInfo.InvariantCulture, v) Then
                target.Key = "diameter"
                target.Op = "eq"
                target.ValueMin = v
                target.IsParsed = True
                target.Display = String.Format(CultureInfo.InvariantCulture, "{0} = {1} {2}",
                    target.Key, v, UnitSuffix(target.Key))
                Return True
            End If

            ' False lets ParseConstraint try field-name based parsing.
            Return False
        End Function

        ''' <summary>
        ''' 三态判定。关键：用 IsViolated/IsSatisfied 而非 Not，不混淆"不违反 ≠ 满足"。
        ''' 边界语义：区间左右端是否闭合由 InclusiveLeft/InclusiveRight 决定。
        ''' </summary>
        Public Shared Function Evaluate(bill As BillSpecValues, c As SpecConstraint) _
                As EvaluationResult
            Dim r As New EvaluationResult()
            ' An unparsed or missing constraint returns unknown before the bill is even looked at.
            If c Is Nothing OrElse Not c.IsParsed Then Return r

            ' 通配规格：任何清单规格均视为满足
            If c.IsWildcard Then
                ' A wildcard is satisfied even when the bill is missing or unparsed, because this
                ' test comes first.
                r.Verdict = "satisfied"
                r.Detail = "候选规格为『" & c.Raw & "』，对任何清单规格均适用"
                Return r
            End If

            ' An unparsed bill cannot violate a constraint, so the result stays unknown rather
            ' than becoming a failure.
            If bill Is Nothing OrElse Not bill.IsParsed Then Return r  ' unknown

            ' When the bill lacks the constrained quantity, for example a perimeter constraint
            ' against a pipe diameter, the result is unknown.
            Dim billVal = PickBillValue(bill, c.Key)
            If Not billVal.HasValue Then Return r  ' unknown

            Dim v = billVal.Value
            Dim unit = UnitSuffix(c.Key)

            ' Single-sided operators compare against ValueMin. Only "range" reads ValueMax.
            Select Case c.Op
                ' Example: a bill perimeter of 2×(1600+1200)=5600 against le 2200 is violated.
                Case "le"
                    If v <= c.ValueMin.Value Then
                        r.Verdict = "satisfied"
                        r.Detail = $"{c.Key}{v.ToString("0.##")} ≤ {c.ValueMin.Value.ToString("0.##")}{unit}"
                    Else
                        r.Verdict = "violated"
                        r.Detail = $"{c.Key}{v.ToString("0.##")} 超过 ≤{c.ValueMin.Value.ToString("0.##")}{unit}"
                    End If
                ' lt, ge and gt build one Detail after the verdict, reusing IsSatisfied to pick
                ' the satisfied or violated wording.
                Case "lt"
                    If v < c.ValueMin.Value Then
                        r.Verdict = "satisfied"
                    Else
                        r.Verdict = "violated"
                    End If
                    r.Detail = $"{c.Key}{v.ToString("0.##")} {If(r.IsSatisfied, "满足", "违反")} <{c.ValueMin.Value.ToString("0.##")}{unit}"
                Case "ge"
                    If v >= c.ValueMin.Value Then
                        r.Verdict = "satisfied"
                    Else
                        r.Verdict = "violated"
                    End If
                    r.Detail = $"{c.Key}{v.ToString("0.##")} {If(r.IsSatisfied, "满足", "违反")} ≥{c.ValueMin.Value.ToString("0.##")}{unit}"
                Case "gt"
                    If v > c.ValueMin.Value Then
                        r.Verdict = "satisfied"
                    Else
                        r.Verdict = "violated"
                    End If
                    r.Detail = $"{c.Key}{v.ToString("0.##")} {If(r.IsSatisfied, "满足", "违反")} >{c.ValueMin.Value.ToString("0.##")}{unit}"
                Case "eq"
                    ' Equality uses a 0.001 tolerance, so values that differ only by float
                    ' rounding count as equal.
                    If Math.Abs(v - c.ValueMin.Value) < 0.001 Then
                        r.Verdict = "satisfied"
                    Else
                        r.Verdict = "violated"
                    End If
                    r.Detail = $"{c.Key}{v.ToString("0.##")} vs ={c.ValueMin.Value.ToString("0.##")}{unit}"
                Case "range"
                    ' Example: airflow 7000 against (7000, 10000] fails leftOk because the left
                    ' end is open, so it is violated. Against (4500, 7000] it is satisfied.
                    Dim inRange As Boolean = True
                    ' 左边界：开区间要求严格大于；闭区间用大于等于
                    Dim leftOk As Boolean = If(c.InclusiveLeft, v >= c.ValueMin.Value, v > c.ValueMin.Value)
                    ' 右边界：闭区间含 max；开区间严格小于
                    Dim rightOk As Boolean = If(c.InclusiveRight, v <= c.ValueMax.Value, v < c.ValueMax.Value)
                    inRange = leftOk AndAlso rightOk
                    If inRange Then
                        r.Verdict = "satisfied"
                        r.Detail = $"{c.Key}{v.ToString("0.##")} ∈ {If(c.InclusiveLeft, "[", "(")}{c.ValueMin.Value.ToString("0.##")},{c.ValueMax.Value.ToString("0.##")}{If(c.InclusiveRight, "]", ")")}{unit}"
                    Else
                        r.Verdict = "violated"
                        r.Detail = $"{c.Key}{v.ToString("0.##")} 不在 {If(c.InclusiveLeft, "[", "(")}{c.ValueMin.Value.ToString("0.##")},{c.ValueMax.Value.ToString("0.##")}{If(c.InclusiveRight, "]", ")")}{unit}"
                    End If
            End Select

            Return r
        End Function

        ''' <summary>
        ''' 识别通用的"通配规格"关键词。
        ''' 候选规格写"各种规格"时，任何清单规格都应视为通过验证。
        ''' 典型格式："各种规格"/"通用"/"不限"/"任意规格"/"无要求"/"—"/"/"/"无" 等。
        ''' </summary>
        Private Shared Function IsWildcardSpec(specText As String) As Boolean
            ' Blank text is not a wildcard. ParseConstraint has already returned for blank input
            ' before calling this.
            If String.IsNullOrWhiteSpace(specText) Then Return False
            ' Trailing punctuation is removed so that "各种规格。" still matches exactly.
            Dim t = specText.Trim().TrimEnd("。"c, "."c, "；"c, ";"c, ","c, "，"c)
            ' 去掉开头的 "1."、 "规格:" 等通用前缀
            t = Regex.Replace(t, "^\s*\d*\s*[\.、]?\s*规格\s*[:：]\s*", "")
            t = t.Trim()
            If t.Length = 0 Then Return False
            ' "规格:各种规格" and "1.规格：不限" reduce to the bare keyword after prefix stripping, but an
            ' exact match is required. Text with extra words, like "各种规格及型号", is not a wildcard.
            Dim wildcardKeys As String() = {
                "各种规格", "各规格", "所有规格", "全部规格",
                "通用", "通用规格", "不限", "不限规格", "无限制", "任意", "任意规格",
                "任何规格", "无要求", "无规格要求", "规格不限",
                "—", "-", "--", "/", "无"
            }
            For Each kw In wildcardKeys
                If String.Equals(t, kw, StringComparison.Ordinal) Then Return True
            Next
            Return False
        End Function

        ' ════════════════════ 内部工具 ════════════════════

        Private Shared Function ContainsAny(text As String, ParamArray keys As String()) As Boolean
            ' Matching is ordinal and ignores case. It returns on the first keyword found, so the
            ' order of keys does not change the answer.
            If String.IsNullOrEmpty(text) OrElse keys Is Nothing Then Return False
            For Each k In keys
                If text.IndexOf(k, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' The earliest position decides, so "截面积≤…" picks "截面积" at index 0 over "面积" at index 1,
        ''' and "排风量…" picks "排风量" over "风量".
        ''' </summary>
        Private Shared Function DetectKeyToken(text As String) As String
            If String.IsNullOrEmpty(text) Then Return ""
            ' 取文本中最先出现的字段名
            Dim bestKey As String = ""
            Dim bestIdx As Integer = Integer.MaxValue
            For Each kvp In ConstraintKeyMap.Keys
                Dim idx = text.IndexOf(kvp, StringComparison.OrdinalIgnoreCase)
                ' The strict less-than keeps the first key met in enumeration when two keys start
                ' at the same index, as "周长" and "周" do.
                If idx >= 0 AndAlso idx < bestIdx Then
                    bestKey = kvp
                    bestIdx = idx
                End If
            Next
            Return bestKey
        End Function

        ''' <summary>
        ''' 约束字段同义映射：字段名 → 标准 key。
        ''' 值是标准 key，与 ParseBillSpec 写入的 BillSpecValues 字段一致。
        ''' </summary>
        Private Shared ReadOnly ConstraintKeyMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"风量", "airflow"}, {"送风量", "airflow"}, {"排风量", "airflow"},
                {"新风量", "airflow"}, {"处理风量", "airflow"}, {"空气量", "airflow"},
                {"周长", "perimeter"}, {"周", "perimeter"},
                {"面积", "area"}, {"截面积", "area"},
                {"厚度", "thickness"}, {"墙厚", "thickness"}, {"板厚", "thickness"},
                {"厚", "thickness"},
                {"直径", "diameter"}, {"管径", "diameter"}, {"外径", "diameter"},
                {"内径", "diameter"}, {"dn", "diameter"}, {"φ", "diameter"}, {"ф", "diameter"},
                {"高度", "height"}, {"高", "height"}, {"檐高", "height"}, {"层高", "height"},
                {"宽度", "width"}, {"宽", "width"}
            }

        ''' <summary>
        ''' 把候选规格中的数值（值本身已带单位后缀，如 3000mm / 2200mm / 2.5m²）
        ''' 统一归一到 BillSpecValues 约定的标准单位（mm / m²）。
        ''' </summary>
        Private Shared Function NormalizeToMm(value As Double, unit As String, keyStd As String) _
                As Double
            ' A Nothing unit becomes empty, which falls through to returning the value unchanged.
            Dim u = (If(unit, "")).ToLowerInvariant()
            ' Dispatch is on the standard key, because the same unit letters scale differently for
            ' lengths, areas and airflow.
            Select Case keyStd
                Case "area"
                    ' 2.5 m² becomes 2,500,000 mm². Bill areas are in mm², so both sides share a
                    ' unit.
                    If u = "m2" OrElse u = "m²" OrElse u = "㎡" Then Return value * 1000000.0
                    Return value  ' 未标单位时，面积默认 mm²
                Case "airflow"
                    ' 默认单位 m³/h；min→h，l/s→h，其它原样
                    If u = "m³/min" OrElse u = "m3/min" Then Return value * 60.0
                    If u = "l/s" Then Return value * 3.6
                    Return value
                Case Else
                    ' Every key other than area and airflow is a length. Only "m" is scaled, so
                    ' 0.7 m becomes 700 mm. Any other unit, mm included, is returned as is.
                    If u = "m" Then Return value * 1000.0
                    Return value
            End Select
        End Function

        ''' <summary>
        ''' Display only. The suffix names the unit values already have after NormalizeToMm and
        ''' ParseBillSpec.
        ''' </summary>
        Private Shared Function UnitSuffix(keyStd As String) As String
            Select Case keyStd
                Case "area" : Return "mm²"
                Case "airflow" : Return "m³/h"
                Case Else : Return "mm"
            End Select
        End Function

        ''' <summary>
        ''' Maps a standard constraint key to the matching BillSpecValues field. A Nothing result
        ''' makes Evaluate return unknown.
        ''' </summary>
        Private Shared Function PickBillValue(bill As BillSpecValues, keyStd As String) _
                As Double?
            Select Case keyStd
                Case "perimeter" : Return bill.Perimeter
                Case "area" : Return bill.Area
                Case "thickness" : Return bill.Thickness
                Case "diameter" : Return bill.Diameter
                Case "width" : Return bill.Width
                Case "height" : Return bill.Height
                Case Else
                    ' 通用派生参数（当前承载 airflow），直接从 Params 按 key 取值
                    Dim v As Double
                    ' Keys with no dedicated property, currently airflow, are looked up in Params
                    ' with ordinal, case-sensitive matching.
                    If bill.Params IsNot Nothing AndAlso bill.Params.TryGetValue(keyStd, v) Then
                        Return v
                    End If
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Only the words captured by the direct-diameter comparison regex reach here.
        ''' </summary>
        Private Shared Function IsLowerOrEqualToken(raw As String) As Boolean
            Select Case raw
                Case "及以下", "以下", "以内" : Return True
                Case Else : Return False
            End Select
        End Function

        ''' <summary>
        ''' Maps an operator word or symbol to the short op codes that Evaluate switches on.
        ''' </summary>
        Private Shared Function OpFromRaw(raw As String) As String
            Select Case raw
                Case "≤", "<=", "不大于", "不超过", "以内" : Return "le"
                Case "<", "小于" : Return "lt"
                Case "≥", ">=", "不小于", "以上" : Return "ge"
                Case ">", "大于" : Return "gt"
                Case "=", "等于" : Return "eq"
                ' An empty op leaves a parsed constraint that Evaluate cannot judge, so it reports
                ' unknown.
                Case Else : Return ""
            End Select
        End Function

        ''' <summary>
        ''' Unknown codes are echoed back unchanged, so an empty op shows as an empty symbol.
        ''' </summary>
        Private Shared Function OpToSymbol(op As String) As String
            Select Case op
                Case "le" : Return "≤"
                Case "lt" : Return "<"
                Case "ge" : Return "≥"
                Case "gt" : Return ">"
                Case "eq" : Return "="
                ' The fallback returns the input, so any code not listed above is shown as given.
                Case Else : Return op
            End Select
        End Function

        ''' <summary>
        ''' 自验证入口：12 例典型规格匹配 PASS/FAIL。
        ''' 不依赖测试框架，可直接调用。
        ''' </summary>
        Public Shared Function VerifyDefaults() As String
            ' Returns a report instead of throwing. Each check adds a line, and the pass/fail
            ' counters are updated by reference.
            Dim sb As New System.Text.StringBuilder()
            Dim pass As Integer = 0, fail As Integer = 0

            ' 0. 500*320 vs 周长≤2200 → satisfied
            Dim b0 = ParseBillSpec("500*320", SpecContextKind.HvacCrossSection)
            ' 500*320 has perimeter 2×(500+320)=1640, within ≤2200.
            Dim c0 = ParseConstraint("周长≤2200mm")
            Dim r0 = Evaluate(b0, c0)
            AppendCase(sb, "防火阀 500*320 vs 周长≤2200mm", r0.IsSatisfied, r0.Detail, pass, fail)

            ' 1. 500*320 vs 周长3600-5400(含5400) → violated
            Dim c1 = ParseConstraint("周长3600-5400mm(含5400mm)")
            ' The "(含5400mm)" clause makes the interval (3600, 5400], and 1640 lies below it.
            Dim r1 = Evaluate(b0, c1)
            AppendCase(sb, "防火阀 500*320 vs 周长3600-5400mm(含5400mm)", r1.IsViolated, r1.Detail, pass, fail)

            ' 2. 1600*1200 vs 周长≤2200 → violated
            Dim b2 = ParseBillSpec("1600*1200", SpecContextKind.HvacCrossSection)
            ' 1600*1200 gives perimeter 5600, above 2200.
            Dim r2 = Evaluate(b2, c0)
            AppendCase(sb, "防火阀 1600*1200 vs 周长≤2200mm", r2.IsViolated, r2.Detail, pass, fail)

            ' 3. 1000*800 vs 周长3600-5400 → satisfied
            Dim b3 = ParseBillSpec("1000*800", SpecContextKind.HvacCrossSection)
            ' Without a "含" clause the interval is [3600, 5400), so 1000*800, perimeter 3600, sits
            ' exactly on the closed left end.
            Dim c3 = ParseConstraint("周长3600-5400mm")
            Dim r3 = Evaluate(b3, c3)
            AppendCase(sb, "防火阀 1000*800 vs 周长3600-5400mm", r3.IsSatisfied, r3.Detail, pass, fail)

            ' 4. 管径 DN25 vs DN≤50 → satisfied
            Dim b4 = ParseBillSpec("DN25", SpecContextKind.Pipe)
            ' This case goes through the keyed "dn" path, because "≤" keeps the direct-diameter
            ' patterns from matching.
            Dim c4 = ParseConstraint("DN≤50")
            Dim r4 = Evaluate(b4, c4)
            AppendCase(sb, "管径 DN25 vs DN≤50", r4.IsSatisfied, r4.Detail, pass, fail)

            ' 5. 门窗 1500*2100 vs "面积≤2.5m²" → violated（面积=3.15m²）
            Dim b5 = ParseBillSpec("1500*2100", SpecContextKind.OpeningRect)
            ' 2.5 m² normalizes to 2,500,000 mm², and 1500×2100 = 3,150,000 mm² exceeds it.
            Dim c5 = ParseConstraint("面积≤2.5m²")
            Dim r5 = Evaluate(b5, c5)
            AppendCase(sb, "门窗 1500*2100 vs 面积≤2.5m²", r5.IsViolated, r5.Detail, pass, fail)

            ' 6. 上下文推断
            Dim ctx = InferContext("70℃防火阀", "")
            ' The check is against an enum value, so ctx.ToString() serves as the detail text.
            AppendCase(sb, "InferContext('70℃防火阀')==HvacCrossSection", ctx = SpecContextKind.HvacCrossSection, ctx.ToString(), pass, fail)

            ' 7~9: 多层规格里的风量声明（排风机箱 5260m3/h）
            Dim bP = ParseBillSpec("1.名称:中效(F8)排风机箱 3.规格:风量:5260m3/h,静压:650Pa,使用工况下功率:3kw", SpecContextKind.Unknown)
            ' The bill is parsed in Unknown context, so only the airflow label makes it parseable.
            ' Airflow 5260 falls in (4500, 7000] and (5000, 10000] and exceeds 4500.
            Dim rP1 = Evaluate(bP, ParseConstraint("风量4500-7000m³/h(含7000m³/h)"))
            AppendCase(sb, "排风机箱 风量=5260 vs 风量4500-7000m³/h(含7000)", rP1.IsSatisfied, rP1.Detail, pass, fail)
            Dim rP2 = Evaluate(bP, ParseConstraint("风量≤4500m³/h"))
            AppendCase(sb, "排风机箱 风量=5260 vs 风量≤4500m³/h", rP2.IsViolated, rP2.Detail, pass, fail)
            Dim rP3 = Evaluate(bP, ParseConstraint("风量5000-10000m³/h(含10000m³/h)"))
            AppendCase(sb, "排风机箱 风量=5260 vs 风量5000-10000m³/h(含10000)", rP3.IsSatisfied, rP3.Detail, pass, fail)

            ' 10~11: 边界 7000 vs 4500-7000(含7000) → satisfied; vs 7000-10000(含10000) → violated
            Dim bBdy = ParseBillSpec("风量:7000m3/h", SpecContextKind.Unknown)
            ' The two boundary cases show that a "含" clause on max opens the left end: 7000 is
            ' inside (4500, 7000] but outside (7000, 10000].
            Dim rB1 = Evaluate(bBdy, ParseConstraint("风量4500-7000m³/h(含7000m³/h)"))
            Dim rB2 = Evaluate(bBdy, ParseConstraint("风量7000-10000m³/h(含10000m³/h)"))
            AppendCase(sb, "边界 7000 vs 4500-7000(含7000)", rB1.IsSatisfied, rB1.Detail, pass, fail)
            AppendCase(sb, "边界 7000 vs 7000-10000(含10000) 应左开→违反", rB2.IsViolated, rB2.Detail, pass, fail)

            ' The header goes in last, at position 0, because the totals are known only after
            ' every case has run.
            sb.Insert(0, $"== SpecConstraintEngine 自验证 == 通过 {pass} / 总计 {pass + fail}{Environment.NewLine}")
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' The counters are ByRef so that one pair of variables in VerifyDefaults adds up across
        ''' all calls.
        ''' </summary>
        Private Shared Sub AppendCase(sb As System.Text.StringBuilder, name As String,
                                      ok As Boolean, detail As String,
                                      ByRef pass As Integer, ByRef fail As Integer)
            ' Each call adds exactly one to either pass or fail, so pass + fail equals the number
            ' of cases run.
            If ok Then pass += 1 Else fail += 1
            sb.Append(If(ok, "  [PASS] ", "  [FAIL] "))
            sb.Append(name)
            If Not String.IsNullOrEmpty(detail) Then sb.Append(" — ").Append(detail)
            sb.AppendLine()
        End Sub

    End Class

End Namespace
