' Validates the input dictionary, hands parsing to DimensionExtractor.TryExtractRectangle, and
' computes the section perimeter as (width+height)×2. The result is wrapped in a
' ToolInvocationResult whose Meta carries width, height, area and, when present, thickness. Each
' rejection path returns Fail with a reason instead of throwing. When PipelineTracer has a sink,
' the outcome is also logged through LogCurrent, so the row index comes from the calling thread's
' CurrentRowIndex rather than from a parameter.
Imports System
Imports System.Collections.Generic
Imports System.Globalization

Namespace 知识库.AI成本测算.Tools
    ''' <summary>
    ''' 断面周长计算工具。
    ''' 适用场景：防火阀 / 排烟阀 / 风管 / 消声器等 HVAC 断面类项目。
    ''' <para>
    ''' 入参 input 约定：
    ''' <list type="bullet">
    '''   <item>"specText" (String, 必填)       — 清单上的规格描述，例如 "500*300"、"规格:500*300mm"、"500×320"。</item>
    '''   <item>"isHvac"   (Boolean, 可选, 默认 true) — 是否 HVAC 断面场景。若为 false 则返回失败。</item>
    ''' </list>
    ''' 输出 Value 为 Double 类型的周长，单位 mm：(width + height) × 2。
    ''' Meta 附带 width/height/area(width*height) 用于诊断。
    ''' </para>
    ''' </summary>
    Public NotInheritable Class PerimeterTool
        Implements ISpecExtractionTool

        ''' <summary>
        ''' Shared single instance; the private constructor keeps it the only one, and ToolRegistry
        ''' registers this same object.
        ''' </summary>
        Public Shared ReadOnly Instance As New PerimeterTool()

        Private Sub New()
        End Sub

        Public ReadOnly Property Name As String Implements ISpecExtractionTool.Name
            Get
                Return "extract_perimeter"
            End Get
        End Property

        Public ReadOnly Property Description As String Implements ISpecExtractionTool.Description
            Get
                Return "从清单规格 a*b（如 500*300）提取宽/高并计算断面周长=(宽+高)×2（毫米）。仅适用于防火阀/排烟阀/风管/消声器等 HVAC 断面类项目。"
            End Get
        End Property

        Public ReadOnly Property ParameterHint As String Implements ISpecExtractionTool.ParameterHint
            Get
                Return "specText: 清单规格原文（如 500*300、500×320、规格:500*300）；isHvac: 是否为 HVAC 断面（默认 true）"
            End Get
        End Property

        ''' <summary>
        ''' Convenience overload for callers that hold only the spec text. It builds a
        ''' case-insensitive dictionary like the one the interface path expects and leaves isHvac
        ''' unset, so isHvac defaults to true.
        ''' </summary>
        Public Shared Function Invoke(specText As String) As ToolInvocationResult
            Dim input As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
                {"specText", specText}
            }
            Return Instance.Invoke(input)
        End Function

        Public Function Invoke(input As Dictionary(Of String, Object)) As ToolInvocationResult Implements ISpecExtractionTool.Invoke
            If input Is Nothing Then Return ToolInvocationResult.Fail("input 为空")

            Dim txt As Object = Nothing
            input.TryGetValue("specText", txt)
            Dim spec As String = If(txt Is Nothing, "", txt.ToString())
            ' A missing key, a null value and whitespace-only text all stop here; non-string
            ' values are accepted through ToString.
            If String.IsNullOrWhiteSpace(spec) Then Return ToolInvocationResult.Fail("specText 为空")

            Dim isHvac As Boolean = True
            Dim hvacObj As Object = Nothing
            If input.TryGetValue("isHvac", hvacObj) AndAlso hvacObj IsNot Nothing Then
                Dim asBool As Boolean
                ' isHvac is read through ToString and Boolean.TryParse, so both a Boolean False
                ' and the string "false" disable the tool, while an unparsable value keeps the
                ' default true instead of failing.
                If Boolean.TryParse(hvacObj.ToString(), asBool) Then isHvac = asBool
            End If
            If Not isHvac Then Return ToolInvocationResult.Fail("非 HVAC 断面场景，不应用本工具")

            Dim rect = DimensionExtractor.TryExtractRectangle(spec)
            If rect Is Nothing Then
                Return ToolInvocationResult.Fail($"未能从『{spec}』解析出 a*b 形式")
            End If

            ' Example: "500×320" gives (500+320)×2 = 1640 for the perimeter and 160000 for the
            ' area. No unit conversion is done, so the numbers are taken as millimetres exactly as
            ' written.
            Dim perimeterMm As Double = (rect.Width + rect.Height) * 2.0
            Dim area As Double = rect.Width * rect.Height

            Dim explain As String = String.Format(CultureInfo.InvariantCulture, "断面宽{0}×高{1}mm → 周长=({0}+{1})×2={2}mm", rect.Width, rect.Height, perimeterMm)

            Dim result = ToolInvocationResult.Ok(perimeterMm, explain)
            result.Meta("width") = rect.Width
            result.Meta("height") = rect.Height
            result.Meta("area") = area
            If rect.Thickness.HasValue Then result.Meta("thickness") = rect.Thickness.Value

            ' The IsEnabled check skips building the trace strings when no sink is registered; Log
            ' would discard them anyway.
            If Cost.知识库.AI成本测算.Diagnostics.PipelineTracer.IsEnabled Then
                Cost.知识库.AI成本测算.Diagnostics.PipelineTracer.LogCurrent(
                    "Tool",
                    $"extract_perimeter → {perimeterMm.ToString("0.##")}mm",
                    $"Input specText: {spec}" & vbCrLf &
                    $"Matched: {rect.MatchedText}" & vbCrLf &
                    explain & vbCrLf &
                    $"Area={area.ToString("0.##")}mm²" & If(rect.Thickness.HasValue, "  Thickness=" & rect.Thickness.Value.ToString("0.##"), ""))
            End If

            Return result
        End Function
    End Class
End Namespace
