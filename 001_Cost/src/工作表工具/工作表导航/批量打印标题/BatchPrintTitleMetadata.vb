' Reads, normalizes, validates, previews and writes the repeated title rows and columns of
' worksheet page setups for a batch operation. CreateOptionsFromWorksheet seeds the options from
' one sheet through GetWorksheetPrintTitles. ValidateOptions checks those options, and
' TryBuildPreview turns one sheet's current titles plus the options into new values and a status.
' TryApplyResolvedTitles then writes those resolved strings to PageSetup. All parsing goes through
' NormalizePrintTitleRows and NormalizePrintTitleColumns, which reduce loose text to the absolute
' form $first:$last, so current and new values are compared in the same shape.
Imports Microsoft.Office.Interop.Excel

Namespace 工作表工具.工作表导航.批量打印标题
''' <summary>
''' Each Apply flag decides whether its text is used at all: blank text with the flag on means
''' clearing that title, while the flag off leaves the sheet's value untouched.
''' </summary>
Public Class BatchPrintTitleOptions
    Public Property ApplyRows As Boolean

    ''' <summary>
    ''' 用户输入或规范化后的顶端标题行文本，如 $1:$3。
    ''' </summary>
    Public Property PrintTitleRows As String = ""

    Public Property ApplyColumns As Boolean

    ''' <summary>
    ''' 用户输入或规范化后的左侧标题列文本，如 $A:$C。
    ''' </summary>
    Public Property PrintTitleColumns As String = ""

    Public Sub New()
    End Sub

    Public Sub New(applyRows As Boolean, printTitleRows As String, applyColumns As Boolean, printTitleColumns As String)
        Me.ApplyRows = applyRows
        Me.PrintTitleRows = If(printTitleRows, "")
        Me.ApplyColumns = applyColumns
        Me.PrintTitleColumns = If(printTitleColumns, "")
    End Sub
End Class

''' <summary>
''' One preview row holding a sheet's titles before and after; the constructor maps every null
''' argument to an empty string.
''' </summary>
Public Class BatchPrintTitlePreviewItem
    Public Property SheetName As String
    Public Property CurrentRows As String
    Public Property CurrentColumns As String
    Public Property NewRows As String
    Public Property NewColumns As String
    Public Property StatusText As String

    Public Sub New()
    End Sub

    Public Sub New(sheetName As String, currentRows As String, currentColumns As String, newRows As String, newColumns As String, statusText As String)
        Me.SheetName = If(sheetName, "")
        Me.CurrentRows = If(currentRows, "")
        Me.CurrentColumns = If(currentColumns, "")
        Me.NewRows = If(newRows, "")
        Me.NewColumns = If(newColumns, "")
        Me.StatusText = If(statusText, "")
    End Sub
End Class

''' <summary>
''' Tally of an apply run; Messages is created with the object and has only a getter, so entries are
''' appended to that one list.
''' </summary>
Public Class BatchPrintTitleResult
    Public Property AppliedCount As Integer
    Public Property SkippedCount As Integer
    Public Property FailedCount As Integer
    Public ReadOnly Property Messages As New List(Of String)
End Class

Public NotInheritable Class BatchPrintTitleService

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Mirrors one sheet's current titles into new options; each Apply flag is on only when that
    ''' title exists, e.g. rows $1:$2 and no columns gives ApplyRows True and ApplyColumns False.
    ''' </summary>
    Public Shared Function CreateOptionsFromWorksheet(ws As Worksheet) As BatchPrintTitleOptions
        Dim currentRows As String = ""
        Dim currentColumns As String = ""
        GetWorksheetPrintTitles(ws, currentRows, currentColumns)
        Return New BatchPrintTitleOptions(currentRows.Length > 0, currentRows, currentColumns.Length > 0, currentColumns)
    End Function

    ''' <summary>
    ''' Both outputs are reset first, so a null sheet or a COM failure yields empty strings rather
    ''' than the caller's earlier values.
    ''' </summary>
    Public Shared Sub GetWorksheetPrintTitles(ws As Worksheet,
                                              ByRef titleRows As String,
                                              ByRef titleColumns As String)
        titleRows = ""
        titleColumns = ""
        If ws Is Nothing Then Exit Sub

        Dim rawRows As String = ""
        Dim rawColumns As String = ""

        ' Each property read has its own Try, so a failure on rows still lets columns be read; the
        ' outer Try covers fetching PageSetup itself.
        Try
            Dim setup As PageSetup = ws.PageSetup
            Try
                rawRows = setup.PrintTitleRows
            Catch
            End Try
            Try
                rawColumns = setup.PrintTitleColumns
            Catch
            End Try
        Catch
        End Try

        ' Values that parse are reshaped to $a:$b; anything else is kept as Excel returned it,
        ' only trimmed.
        titleRows = NormalizeExistingRows(rawRows)
        titleColumns = NormalizeExistingColumns(rawColumns)
    End Sub

    ''' <summary>
    ''' Only flagged items are checked, and blank text passes because allowBlank is True; the
    ''' normalized value is discarded here and recomputed by TryBuildPreview.
    ''' </summary>
    Public Shared Function ValidateOptions(options As BatchPrintTitleOptions,
                                           ByRef validationMessage As String) As Boolean
        validationMessage = ""

        If options Is Nothing Then
            validationMessage = "未提供打印标题设置。"
            Return False
        End If

        If Not options.ApplyRows AndAlso Not options.ApplyColumns Then
            validationMessage = "请至少勾选一个要批量设置的项目。"
            Return False
        End If

        Dim normalized As String = ""
        If options.ApplyRows AndAlso Not NormalizePrintTitleRows(options.PrintTitleRows, normalized, True) Then
            validationMessage = "顶端标题行格式不正确，请输入如 1、1:3 或 $1:$3。"
            Return False
        End If

        If options.ApplyColumns AndAlso Not NormalizePrintTitleColumns(options.PrintTitleColumns, normalized, True) Then
            validationMessage = "左侧标题列格式不正确，请输入如 A、A:C 或 $A:$C。"
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Outputs start as the current values, so an item whose flag is off carries its current text
    ''' through unchanged.
    ''' </summary>
    Public Shared Function TryBuildPreview(currentRows As String,
                                           currentColumns As String,
                                           options As BatchPrintTitleOptions,
                                           ByRef newRows As String,
                                           ByRef newColumns As String,
                                           ByRef statusText As String) As Boolean
        newRows = If(currentRows, "")
        newColumns = If(currentColumns, "")
        statusText = ""

        Dim validationMessage As String = ""
        If Not ValidateOptions(options, validationMessage) Then
            statusText = validationMessage
            Return False
        End If

        ' Normalizing writes straight into newRows; blank input yields an empty string, meaning
        ' the title will be cleared.
        If options.ApplyRows AndAlso Not NormalizePrintTitleRows(options.PrintTitleRows, newRows, True) Then
            statusText = "顶端标题行格式不正确"
            Return False
        End If

        If options.ApplyColumns AndAlso Not NormalizePrintTitleColumns(options.PrintTitleColumns, newColumns, True) Then
            statusText = "左侧标题列格式不正确"
            Return False
        End If

        If String.Equals(newRows, currentRows, StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(newColumns, currentColumns, StringComparison.OrdinalIgnoreCase) Then
            statusText = "无需更改"
        Else
            statusText = "将更新"
        End If

        Return True
    End Function

    ''' <summary>
    ''' Writes already resolved strings without reparsing them, touching only flagged items;
    ''' whitespace-only text is written as an empty string. Rows are written before columns, so an
    ''' exception on columns can leave rows already changed; the exception text comes back in
    ''' message with False.
    ''' </summary>
    Public Shared Function TryApplyResolvedTitles(ws As Worksheet,
                                                  applyRows As Boolean,
                                                  titleRows As String,
                                                  applyColumns As Boolean,
                                                  titleColumns As String,
                                                  ByRef message As String) As Boolean
        message = ""
        If ws Is Nothing Then
            message = "工作表不存在。"
            Return False
        End If

        Try
            Dim setup As PageSetup = ws.PageSetup
            If applyRows Then
                setup.PrintTitleRows = If(String.IsNullOrWhiteSpace(titleRows), "", titleRows)
            End If
            If applyColumns Then
                setup.PrintTitleColumns = If(String.IsNullOrWhiteSpace(titleColumns), "", titleColumns)
            End If
            Return True
        Catch ex As Exception
            message = ex.Message
            Return False
        End Try
    End Function

    Public Shared Function GetDisplayText(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return "（无）"
        End If
        Return value
    End Function

    ''' <summary>
    ''' Accepts forms such as 3, 1:3, 1-3, $1:$3 or =Sheet1!$3:$1, with full-width colon or dashes.
    ''' Trace =Sheet1!$3:$1: CleanInput drops the =, StripSheetPrefix keeps $3:$1, removing $ gives
    ''' 3:1, the parts parse as 3 and 1, are swapped, and normalized becomes $1:$3. normalized stays
    ''' empty on every failure path.
    ''' </summary>
    Public Shared Function NormalizePrintTitleRows(input As String,
                                                   ByRef normalized As String,
                                                   Optional allowBlank As Boolean = True) As Boolean
        normalized = ""
        Dim cleaned As String = CleanInput(input)
        ' Empty input succeeds, with normalized empty, only when allowBlank is True.
        If cleaned.Length = 0 Then Return allowBlank

        cleaned = StripSheetPrefix(cleaned)
        cleaned = cleaned.Replace("$", "").Trim()
        cleaned = cleaned.Replace("：", ":").Replace("－", "-").Replace("—", "-")

        ' A dash becomes the separator only when no colon exists, so 1-3 becomes 1:3 while 1:3-4
        ' keeps its dash and fails to parse.
        If cleaned.Contains("-") AndAlso Not cleaned.Contains(":") Then
            cleaned = cleaned.Replace("-", ":")
        End If

        Dim parts() As String = cleaned.Split(":"c)
        If parts.Length = 0 OrElse parts.Length > 2 Then
            Return False
        End If

        Dim startIndex As Integer = 0
        Dim endIndex As Integer = 0
        If Not Integer.TryParse(parts(0).Trim(), startIndex) Then Return False

        If parts.Length = 1 Then
            endIndex = startIndex
        ElseIf Not Integer.TryParse(parts(1).Trim(), endIndex) Then
            Return False
        End If

        ' Zero and negative numbers are rejected; a reversed range is swapped, not refused.
        If startIndex <= 0 OrElse endIndex <= 0 Then Return False
        If startIndex > endIndex Then
            Dim t As Integer = startIndex
            startIndex = endIndex
            endIndex = t
        End If

        normalized = "$" & startIndex.ToString() & ":$" & endIndex.ToString()
        Return True
    End Function

    ''' <summary>
    ''' Same pipeline as the rows version, but with column letters. Trace c-a: the dash becomes a
    ''' colon, TryParseColumnLetters uppercases and reads C as 3 and A as 1, the pair is swapped,
    ''' and normalized becomes $A:$C.
    ''' </summary>
    Public Shared Function NormalizePrintTitleColumns(input As String,
                                                      ByRef normalized As String,
                                                      Optional allowBlank As Boolean = True) As Boolean
        normalized = ""
        Dim cleaned As String = CleanInput(input)
        If cleaned.Length = 0 Then Return allowBlank

        cleaned = StripSheetPrefix(cleaned)
        cleaned = cleaned.Replace("$", "").Trim()
        cleaned = cleaned.Replace("：", ":").Replace("－", "-").Replace("—", "-")

        If cleaned.Contains("-") AndAlso Not cleaned.Contains(":") Then
            cleaned = cleaned.Replace("-", ":")
        End If

        Dim parts() As String = cleaned.Split(":"c)
        If parts.Length = 0 OrElse parts.Length > 2 Then
            Return False
        End If

        Dim startNumber As Integer = 0
        Dim endNumber As Integer = 0
        If Not TryParseColumnLetters(parts(0).Trim(), startNumber) Then Return False

        If parts.Length = 1 Then
            endNumber = startNumber
        ElseIf Not TryParseColumnLetters(parts(1).Trim(), endNumber) Then
            Return False
        End If

        If startNumber <= 0 OrElse endNumber <= 0 Then Return False
        If startNumber > endNumber Then
            Dim t As Integer = startNumber
            startNumber = endNumber
            endNumber = t
        End If

        normalized = "$" & ColumnNumberToLetters(startNumber) & ":$" & ColumnNumberToLetters(endNumber)
        Return True
    End Function

    ''' <summary>
    ''' Falls back to the trimmed raw text on a parse failure, so an unusual existing setting is
    ''' still shown rather than lost.
    ''' </summary>
    Private Shared Function NormalizeExistingRows(value As String) As String
        Dim normalized As String = ""
        If NormalizePrintTitleRows(value, normalized, True) Then
            Return normalized
        End If
        Return SafeTrim(value)
    End Function

    Private Shared Function NormalizeExistingColumns(value As String) As String
        Dim normalized As String = ""
        If NormalizePrintTitleColumns(value, normalized, True) Then
            Return normalized
        End If
        Return SafeTrim(value)
    End Function

    ''' <summary>
    ''' Trims and drops one leading =, as in a formula-style reference.
    ''' </summary>
    Private Shared Function CleanInput(value As String) As String
        Dim text As String = SafeTrim(value)
        If text.StartsWith("=") Then
            text = text.Substring(1).Trim()
        End If
        Return text
    End Function

    ''' <summary>
    ''' Keeps only the text after the last !, e.g. 'My Sheet'!$1:$2 becomes $1:$2; a trailing ! with
    ''' nothing after it leaves the text as is, which then fails to parse.
    ''' </summary>
    Private Shared Function StripSheetPrefix(value As String) As String
        Dim text As String = SafeTrim(value)
        Dim idx As Integer = text.LastIndexOf("!"c)
        If idx >= 0 AndAlso idx + 1 < text.Length Then
            text = text.Substring(idx + 1)
        End If
        Return text.Trim()
    End Function

    Private Shared Function SafeTrim(value As String) As String
        Return If(value, "").Trim()
    End Function

    ''' <summary>
    ''' Reads letters as bijective base 26 with A=1 to Z=26, e.g. AB = 1*26 + 2 = 28. Any non-letter
    ''' fails, and the check inside the loop stops once the running value exceeds 16384, which also
    ''' keeps long strings from overflowing.
    ''' </summary>
    Private Shared Function TryParseColumnLetters(value As String, ByRef columnNumber As Integer) As Boolean
        columnNumber = 0
        Dim text As String = If(value, "").Trim().ToUpperInvariant()
        If text.Length = 0 Then Return False

        For Each ch As Char In text
            If ch < "A"c OrElse ch > "Z"c Then
                Return False
            End If
            columnNumber = columnNumber * 26 + (AscW(ch) - AscW("A"c) + 1)
            If columnNumber > 16384 Then
                Return False
            End If
        Next

        Return columnNumber > 0
    End Function

    ''' <summary>
    ''' Inverse of TryParseColumnLetters. Subtracting 1 before each Mod lets Z map to 26 without a
    ''' zero digit: for 28, 27 Mod 26 gives B and 27 \ 26 leaves 1, then 0 gives A; the stack yields
    ''' the last pushed letter first, giving AB.
    ''' </summary>
    Private Shared Function ColumnNumberToLetters(columnNumber As Integer) As String
        If columnNumber <= 0 Then Return ""

        Dim value As Integer = columnNumber
        Dim chars As New Stack(Of Char)()

        Do While value > 0
            value -= 1
            chars.Push(ChrW(AscW("A"c) + (value Mod 26)))
            value \= 26
        Loop

        Return New String(chars.ToArray())
    End Function

End Class
End Namespace
