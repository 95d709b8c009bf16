' Merges a fixed set of built-in price formulas with a user formula library kept as XML in the
' user's application data folder, and answers lookups over the merged set. GetEffectiveDefinitions
' rebuilds the merged list on every call, so GetDefinitionsByCategory and FindDefinition re-read
' the file each time. Loading validates each stored entry and silently drops invalid ones. Saving
' goes through NormalizeCustomDefinitions, which validates and rejects duplicates before anything
' touches the disk. The only shared state is the fixed file path.
Imports System.Globalization
Imports System.IO
Imports Cost.SELREREN.参数提取

Namespace SELREREN.参数提取
Public NotInheritable Class ParameterFormulaStore
    ''' <summary>
    ''' The private constructor prevents instances; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Resolved once per process. Loading treats a missing file as an empty library, and
    ''' SaveCustomDefinitions creates the HKCostTools folder on first save.
    ''' </summary>
    Private Shared ReadOnly ConfigFilePath As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
        "HKCostTools",
        "ParameterExtractFormulas.xml")

    ''' <summary>
    ''' Built-ins are added first and custom entries second under the same case-insensitive GetKey
    ''' map, so an enabled custom entry with a built-in's key replaces it. A disabled custom entry
    ''' is skipped rather than removing anything, so the built-in it shares a key with stays in
    ''' effect.
    ''' </summary>
    Public Shared Function GetEffectiveDefinitions() As List(Of ParameterFormulaDefinition)
        Dim map As New Dictionary(Of String, ParameterFormulaDefinition)(StringComparer.OrdinalIgnoreCase)

        For Each item In GetBuiltInDefinitions()
            If item IsNot Nothing AndAlso item.Enabled Then
                map(item.GetKey()) = item.Clone()
            End If
        Next

        Dim customDefinitions As List(Of ParameterFormulaDefinition)
        Try
            customDefinitions = LoadCustomDefinitions()
        Catch
            ' An unreadable library leaves the built-in formulas in effect; the library dialog
            ' reports the error and keeps the file.
            customDefinitions = New List(Of ParameterFormulaDefinition)()
        End Try

        For Each item In customDefinitions
            If item IsNot Nothing AndAlso item.Enabled Then
                map(item.GetKey()) = item.Clone()
            End If
        Next

        ' Null category or name sorts as an empty string, putting such entries first.
        Return map.Values _
            .OrderBy(Function(item) If(item.Category, "")) _
            .ThenBy(Function(item) If(item.Name, "")) _
            .ToList()
    End Function

    ''' <summary>
    ''' Both the argument and each item's category go through NormalizeCategory, so any spelling
    ''' that normalizes to the same value matches; the result is re-sorted by name alone.
    ''' </summary>
    Public Shared Function GetDefinitionsByCategory(category As String) As List(Of ParameterFormulaDefinition)
        Dim normalizedCategory = ParameterFormulaConstants.NormalizeCategory(category)

        Return GetEffectiveDefinitions() _
            .Where(Function(item) String.Equals(ParameterFormulaConstants.NormalizeCategory(item.Category), normalizedCategory, StringComparison.OrdinalIgnoreCase)) _
            .OrderBy(Function(item) If(item.Name, "")) _
            .ToList()
    End Function

    ''' <summary>
    ''' A null or whitespace name returns Nothing without reading the file. Names are trimmed on
    ''' both sides and compared ignoring case, and the first match is returned as a clone.
    ''' </summary>
    Public Shared Function FindDefinition(category As String, formulaName As String) As ParameterFormulaDefinition
        Dim normalizedCategory = ParameterFormulaConstants.NormalizeCategory(category)
        Dim normalizedName = If(formulaName, "").Trim()

        If normalizedName.Length = 0 Then Return Nothing

        For Each item In GetEffectiveDefinitions()
            If String.Equals(ParameterFormulaConstants.NormalizeCategory(item.Category), normalizedCategory, StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(If(item.Name, "").Trim(), normalizedName, StringComparison.OrdinalIgnoreCase) Then
                Return item.Clone()
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Produces one direct main-material formula plus one labor interval formula for each distinct
    ''' name in ParameterExtractEngine.IntervalFormulas, all marked built-in and enabled.
    ''' </summary>
    Public Shared Function GetBuiltInDefinitions() As List(Of ParameterFormulaDefinition)
        Dim definitions As New List(Of ParameterFormulaDefinition)()

        definitions.Add(New ParameterFormulaDefinition() With {
            .Category = "主材",
            .Name = "铜管米价",
            .Kind = "直接公式",
            .ResultFormula = "(P1-P2)*P2*0.028*(铜价+加工费)/1000",
            .MissingP3Mode = "不使用参数3",
            .Enabled = True,
            .IsBuiltIn = True,
            .Remark = "内置主材公式，参数1=外径，参数2=壁厚。"
        })

        ' Rows sharing a name become one definition, emitted in name order.
        Dim groupedIntervals = ParameterExtractEngine.IntervalFormulas _
            .GroupBy(Function(item) item.Name) _
            .OrderBy(Function(group) group.Key)

        For Each group In groupedIntervals
            ' Metric and missing-P3 mode come from the first row only; the metrics of the group's
            ' other rows are not consulted.
            Dim first = group.First()
            Dim definition As New ParameterFormulaDefinition() With {
                .Category = "劳务",
                .Name = group.Key,
                .Kind = "区间公式",
                .MetricFormula = If(first.Metric = IntervalMetric.Perimeter, "周长", "面积"),
                .MissingP3Mode = If(first.Metric = IntervalMetric.Area, "缺少参数3时按投影面积", "不使用参数3"),
                .Enabled = True,
                .IsBuiltIn = True,
                .Remark = "内置劳务区间公式。"
            }

            ' Rows are copied in ascending order of lower bound, then upper bound, whatever their
            ' order in the source table.
            For Each interval In group.OrderBy(Function(row) row.MinExclusive).ThenBy(Function(row) row.MaxInclusive)
                definition.Intervals.Add(New ParameterFormulaInterval() With {
                    .MinExclusive = interval.MinExclusive,
                    .MaxInclusive = interval.MaxInclusive,
                    .Price = interval.Price
                })
            Next

            definitions.Add(definition)
        Next

        Return definitions
    End Function

    ''' <summary>
    ''' Returns an empty list when the file or its root element is missing. Category, kind and P3
    ''' mode are normalized on read. Enabled defaults to True when the attribute is absent, and
    ''' IsBuiltIn is always False.
    ''' </summary>
    Public Shared Function LoadCustomDefinitions() As List(Of ParameterFormulaDefinition)
        Dim definitions As New List(Of ParameterFormulaDefinition)()

        Try
            If Not File.Exists(ConfigFilePath) Then Return definitions

            Dim doc = XDocument.Load(ConfigFilePath)
            Dim root = doc.Root
            If root Is Nothing Then Return definitions

            For Each formulaElement In root.Elements("Formula")
                Dim definition As New ParameterFormulaDefinition() With {
                    .Category = ParameterFormulaConstants.NormalizeCategory(GetAttribute(formulaElement, "Category")),
                    .Name = GetAttribute(formulaElement, "Name"),
                    .Kind = ParameterFormulaConstants.NormalizeKind(GetAttribute(formulaElement, "Kind")),
                    .ResultFormula = GetAttribute(formulaElement, "ResultFormula"),
                    .MetricFormula = GetAttribute(formulaElement, "MetricFormula"),
                    .MissingP3Mode = ParameterFormulaConstants.NormalizeMissingP3Mode(GetAttribute(formulaElement, "MissingP3Mode")),
                    .Enabled = ParseBoolean(GetAttribute(formulaElement, "Enabled"), True),
                    .IsBuiltIn = False,
                    .Remark = GetAttribute(formulaElement, "Remark")
                }

                For Each intervalElement In formulaElement.Elements("Interval")
                    definition.Intervals.Add(New ParameterFormulaInterval() With {
                        .MinExclusive = ParseDouble(GetAttribute(intervalElement, "MinExclusive")),
                        .MaxInclusive = ParseDouble(GetAttribute(intervalElement, "MaxInclusive")),
                        .Price = ParseDouble(GetAttribute(intervalElement, "Price")),
                        .Remark = GetAttribute(intervalElement, "Remark")
                    })
                Next

                ' The error text is discarded and the whole formula is dropped. For example, if
                ' both bounds of one interval read as 0, then 0 <= 0 fails the check and the
                ' formula never loads.
                Dim err As String = ""
                If ValidateDefinition(definition, err) Then
                    definitions.Add(definition)
                End If
            Next
        Catch ex As Exception
            ' Parse or IO failures are rethrown with the original as inner exception;
            ' GetEffectiveDefinitions swallows this, but direct callers see it.
            Throw New Exception($"读取自定义公式配置失败：{ex.Message}", ex)
        End Try

        Return definitions
    End Function

    Public Shared Sub SaveCustomDefinitions(definitions As IEnumerable(Of ParameterFormulaDefinition))
        ' Runs first, so an invalid or duplicate entry throws before the folder is created or the
        ' existing file is overwritten.
        Dim normalized = NormalizeCustomDefinitions(definitions)
        Dim directoryPath = Path.GetDirectoryName(ConfigFilePath)
        If Not Directory.Exists(directoryPath) Then
            Directory.CreateDirectory(directoryPath)
        End If

        Dim root As New XElement("FormulaLibrary")
        For Each item In normalized
            Dim formulaElement As New XElement("Formula")
            ' XElement.SetAttributeValue omits the attribute when the value is Nothing, and
            ' GetAttribute reads that back as an empty string.
            formulaElement.SetAttributeValue("Category", item.Category)
            formulaElement.SetAttributeValue("Name", item.Name)
            formulaElement.SetAttributeValue("Kind", item.Kind)
            formulaElement.SetAttributeValue("ResultFormula", item.ResultFormula)
            formulaElement.SetAttributeValue("MetricFormula", item.MetricFormula)
            formulaElement.SetAttributeValue("MissingP3Mode", item.MissingP3Mode)
            ' Written as 1 or 0, both of which ParseBoolean reads back correctly.
            formulaElement.SetAttributeValue("Enabled", If(item.Enabled, "1", "0"))
            formulaElement.SetAttributeValue("Remark", item.Remark)

            If item.Intervals IsNot Nothing Then
                For Each interval In item.Intervals
                    If interval Is Nothing Then Continue For

                    Dim intervalElement As New XElement("Interval")
                    ' Invariant culture keeps the decimal point stable across locales; 12.5
                    ' becomes "12.5", 3 becomes "3", and 0.123456789 rounds to "0.12345679".
                    intervalElement.SetAttributeValue("MinExclusive", FormatNumber(interval.MinExclusive))
                    intervalElement.SetAttributeValue("MaxInclusive", FormatNumber(interval.MaxInclusive))
                    intervalElement.SetAttributeValue("Price", FormatNumber(interval.Price))
                    intervalElement.SetAttributeValue("Remark", If(interval.Remark, ""))
                    formulaElement.Add(intervalElement)
                Next
            End If

            root.Add(formulaElement)
        Next

        Dim doc As New XDocument(root)
        ' Replaces the whole file, so definitions left out of the argument are removed from the
        ' library.
        doc.Save(ConfigFilePath)
    End Sub

    ''' <summary>
    ''' Null input gives an empty list and null items are skipped. Disabled items are still
    ''' validated and still count toward duplicate detection. The name is trimmed before GetKey, so
    ''' names that differ only in surrounding spaces or letter case can collide.
    ''' </summary>
    Public Shared Function NormalizeCustomDefinitions(definitions As IEnumerable(Of ParameterFormulaDefinition)) As List(Of ParameterFormulaDefinition)
        Dim result As New List(Of ParameterFormulaDefinition)()
        Dim keySet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If definitions Is Nothing Then Return result

        For Each item In definitions
            If item Is Nothing Then Continue For

            Dim normalized = item.Clone()
            normalized.Category = ParameterFormulaConstants.NormalizeCategory(normalized.Category)
            normalized.Kind = ParameterFormulaConstants.NormalizeKind(normalized.Kind)
            normalized.MissingP3Mode = ParameterFormulaConstants.NormalizeMissingP3Mode(normalized.MissingP3Mode)
            normalized.Name = If(normalized.Name, "").Trim()
            normalized.IsBuiltIn = False

            Dim err As String = ""
            If Not ValidateDefinition(normalized, err) Then
                Throw New Exception($"公式【{normalized.Name}】无效：{err}")
            End If

            Dim key = normalized.GetKey()
            If keySet.Contains(key) Then
                Throw New Exception($"公式名称重复：{normalized.Category} - {normalized.Name}")
            End If

            keySet.Add(key)
            result.Add(normalized)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Checks run in order and stop at the first failure. err is empty only on success. Category
    ''' and kind are normalized for comparison without changing the definition.
    ''' </summary>
    Public Shared Function ValidateDefinition(definition As ParameterFormulaDefinition, ByRef err As String) As Boolean
        err = ""

        If definition Is Nothing Then
            err = "公式为空"
            Return False
        End If

        Dim category = ParameterFormulaConstants.NormalizeCategory(definition.Category)
        If category <> "主材" AndAlso category <> "劳务" Then
            err = "类别必须为主材或劳务"
            Return False
        End If

        If String.IsNullOrWhiteSpace(definition.Name) Then
            err = "公式名称不能为空"
            Return False
        End If

        Dim kind = ParameterFormulaConstants.NormalizeKind(definition.Kind)
        If kind <> "直接公式" AndAlso kind <> "区间公式" Then
            err = "公式类型必须为直接公式或区间公式"
            Return False
        End If

        If kind = "直接公式" AndAlso String.IsNullOrWhiteSpace(definition.ResultFormula) Then
            err = "直接公式必须填写结果公式"
            Return False
        End If

        If kind = "区间公式" Then
            If String.IsNullOrWhiteSpace(definition.MetricFormula) Then
                err = "区间公式必须填写指标公式"
                Return False
            End If

            ' The count includes Nothing entries, which the loop below skips.
            If definition.Intervals Is Nothing OrElse definition.Intervals.Count = 0 Then
                err = "区间公式必须至少填写一条区间明细"
                Return False
            End If

            For Each interval In definition.Intervals
                If interval Is Nothing Then Continue For
                ' Bounds are exclusive below and inclusive above, so equal bounds such as 10 and
                ' 10 describe an empty range and are rejected. Overlaps or gaps between intervals
                ' are not checked.
                If interval.MaxInclusive <= interval.MinExclusive Then
                    err = "区间上限必须大于下限"
                    Return False
                End If
            Next
        End If

        Return True
    End Function

    Private Shared Function GetAttribute(element As XElement, name As String) As String
        If element Is Nothing Then Return ""
        Dim attr = element.Attribute(name)
        If attr Is Nothing Then Return ""
        Return If(attr.Value, "")
    End Function

    ''' <summary>
    ''' Blank text returns the default. Only 1, true in any case, 是 and 启用 read as True, so "0" or
    ''' "yes" reads as False.
    ''' </summary>
    Private Shared Function ParseBoolean(text As String, defaultValue As Boolean) As Boolean
        Dim normalized = If(text, "").Trim()
        If normalized.Length = 0 Then Return defaultValue
        Return normalized = "1" OrElse
               normalized.Equals("true", StringComparison.OrdinalIgnoreCase) OrElse
               normalized = "是" OrElse
               normalized = "启用"
    End Function

    Private Shared Function ParseDouble(text As String) As Double
        Dim value As Double = 0.0
        ParameterExtractEngine.TryParseDouble(If(text, ""), value)
        Return value
    End Function

    Private Shared Function FormatNumber(value As Double) As String
        Return value.ToString("0.########", CultureInfo.InvariantCulture)
    End Function
End Class
End Namespace
