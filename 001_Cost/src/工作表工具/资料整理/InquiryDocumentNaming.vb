Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace 工作表工具.资料整理
    ''' <summary>
    ''' 询价单文件命名：专业_品牌名_产品名称_项目缩写_yyyyMMdd.扩展名
    ''' </summary>
    Public NotInheritable Class InquiryDocumentNaming
        ''' <summary>
        ''' Turns raw cell input into naming fields and turns those fields into one file name.
        ''' NormalizeCellValue cleans what a cell holds. BuildFileName first runs Validate, then
        ''' parses the date again and joins the sanitized parts with underscores. Validate and
        ''' BuildFileName read dates through the same DateFormats list, so any date that passes
        ''' validation also yields a yyyyMMdd stamp in the name.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Parsed exactly with the invariant culture, so day-first or month-first text such as
        ''' d/M/yyyy is rejected.
        ''' </summary>
        Private Shared ReadOnly DateFormats As String() = {
            "yyyy-M-d", "yyyy/M/d", "yyyy.M.d", "yyyyMMdd", "yyyy年M月d日", "yyyy-M-d H:mm:ss", "yyyy/M/d H:mm:ss"}

        ''' <summary>
        ''' 单元格取值：日期字段接受 Excel 日期序号；其余字段取显示文本，合并空白。
        ''' </summary>
        Public Shared Function NormalizeCellValue(value As Object, text As String, field As InquiryDocumentField) As String
            Dim raw As String = If(text, "")
            ' Display text wins; the raw value is a fallback only when the text is blank.
            If String.IsNullOrWhiteSpace(raw) AndAlso value IsNot Nothing Then raw = Convert.ToString(value, CultureInfo.InvariantCulture)
            ' Runs of whitespace, including line breaks, collapse to one space, so "a" followed by
            ' a line break and " b" becomes "a b".
            raw = Regex.Replace(raw, "\s+", " ").Trim()

            If field = InquiryDocumentField.DocumentDate Then
                Dim parsed As DateTime
                ' A Double is read as an Excel date serial. If FromOADate throws on an
                ' out-of-range serial, the text path below is tried instead.
                If TypeOf value Is Double Then
                    Try
                        Return DateTime.FromOADate(CDbl(value)).ToString("yyyy-MM-dd")
                    Catch
                    End Try
                End If
                ' Text in one of DateFormats is rewritten as yyyy-MM-dd; anything else is returned
                ' as cleaned text, and Validate reports it later.
                If TryNormalizeDate(raw, parsed) Then Return parsed.ToString("yyyy-MM-dd")
            End If
            Return raw
        End Function

        ''' <summary>
        ''' 返回第一条问题说明；全部有效时返回空字符串。
        ''' </summary>
        Public Shared Function Validate(metadata As InquiryDocumentMetadata) As String
            If metadata Is Nothing Then Return "请填写命名信息。"
            If String.IsNullOrWhiteSpace(metadata.Specialty) Then Return "请填写专业。"
            If String.IsNullOrWhiteSpace(metadata.Brand) Then Return "请填写品牌名。"
            If String.IsNullOrWhiteSpace(metadata.ProductName) Then Return "请填写产品名称。"
            If String.IsNullOrWhiteSpace(metadata.ProjectAbbreviation) Then Return "请填写项目缩写。"
            If String.IsNullOrWhiteSpace(metadata.DocumentDate) Then Return "请填写日期。"
            Dim parsed As DateTime
            If Not TryNormalizeDate(metadata.DocumentDate, parsed) Then Return "日期格式无效，请使用如 2024-05-01 的格式。"
            Return ""
        End Function

        Public Shared Function TryNormalizeDate(text As String, ByRef result As DateTime) As Boolean
            If String.IsNullOrWhiteSpace(text) Then Return False
            Dim trimmed = text.Trim()
            If DateTime.TryParseExact(trimmed, DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, result) Then
                ' Drops any time of day, so the two formats with seconds still give a date-only
                ' value.
                result = result.Date
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' 信息不完整或日期无效时抛出异常。文件名中的非法字符替换为下划线。
        ''' </summary>
        Public Shared Function BuildFileName(metadata As InquiryDocumentMetadata, extension As String) As String
            Dim problem = Validate(metadata)
            If problem.Length > 0 Then Throw New ArgumentException(problem)
            Dim parsed As DateTime
            ' The return value is ignored because Validate has just confirmed that this date
            ' parses.
            TryNormalizeDate(metadata.DocumentDate, parsed)
            Dim parts = {metadata.Specialty, metadata.Brand, metadata.ProductName, metadata.ProjectAbbreviation, parsed.ToString("yyyyMMdd")}
            ' A blank extension falls back to .xlsx, and a missing dot is added, so "xlsm" becomes
            ' ".xlsm".
            Dim ext = If(String.IsNullOrWhiteSpace(extension), ".xlsx", extension.Trim())
            If Not ext.StartsWith(".") Then ext = "." & ext
            Return String.Join("_", parts.Select(Function(p) SanitizePart(p))) & ext
        End Function

        Friend Shared Function SanitizePart(value As String) As String
            Dim result = If(value, "").Trim()
            ' Each invalid file-name character and each extra path character becomes "_", so a
            ' part written "A/B" becomes "A_B". Nothing becomes an empty part.
            For Each c In Path.GetInvalidFileNameChars().Concat({"\"c, "/"c, ":"c, "*"c, "?"c, """"c, "<"c, ">"c, "|"c})
                result = result.Replace(c, "_"c)
            Next
            Return result
        End Function
    End Class
End Namespace
