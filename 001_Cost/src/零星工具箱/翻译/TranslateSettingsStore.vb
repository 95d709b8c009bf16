' Stores the translation options as a key=value text file in a folder under the user's roaming
' application data. Load starts from a new TranslateOptions and overlays each key it recognises,
' so missing keys, unknown keys, bad values or an unreadable file leave the defaults in place.
' Save writes the same ten keys that ApplyValue reads, with booleans as 1/0 and integers in
' invariant culture, so a saved file reads back to the same values. Both methods swallow every
' exception, so callers never see a failure.
Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace 零星工具箱.翻译
    Public NotInheritable Class TranslateSettingsStore
        ''' <summary>
        ''' Folder name under ApplicationData; GetStoragePath creates it on demand.
        ''' </summary>
        Private Const FolderName As String = "HKCostTools"
        Private Const FileName As String = "TranslateSettings.txt"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A missing file gives plain defaults; lines overwrite values in file order, so a repeated
        ''' key keeps its last value.
        ''' </summary>
        Public Shared Function Load() As TranslateOptions
            Dim options As New TranslateOptions()
            ' Any read or parse error ends the loop early, but the keys applied so far are kept.
            Try
                Dim path = GetStoragePath()
                If Not File.Exists(path) Then Return options
                For Each line In File.ReadAllLines(path, Encoding.UTF8)
                    ' Blank lines and lines whose first non-space character is '#' are skipped,
                    ' which covers the header Save writes.
                    If String.IsNullOrWhiteSpace(line) OrElse line.TrimStart().StartsWith("#") Then Continue For
                    Dim index = line.IndexOf("="c)
                    ' Skips lines with no '=' and lines that start with it, such as "=1"; only the
                    ' first '=' splits, so "a=b=c" gives key "a" and value "b=c".
                    If index <= 0 Then Continue For
                    ApplyValue(options, line.Substring(0, index).Trim(), line.Substring(index + 1).Trim())
                Next
            Catch
            End Try
            Return options
        End Function

        ''' <summary>
        ''' A null argument writes nothing; otherwise the whole file is replaced, not merged.
        ''' </summary>
        Public Shared Sub Save(options As TranslateOptions)
            If options Is Nothing Then Return
            Try
                Dim sb As New StringBuilder()
                sb.AppendLine("# Translate feature settings")
                sb.AppendLine("SourceLanguage=" & options.SourceLanguage)
                sb.AppendLine("TargetLanguage=" & options.TargetLanguage)
                ' Saved as its integer value; Load accepts only 0 to 2 for this key.
                sb.AppendLine("WriteMode=" & CInt(options.WriteMode).ToString(CultureInfo.InvariantCulture))
                sb.AppendLine("SkipFormulaCells=" & If(options.SkipFormulaCells, "1", "0"))
                sb.AppendLine("SkipNumbersDatesAndBlanks=" & If(options.SkipNumbersDatesAndBlanks, "1", "0"))
                sb.AppendLine("PreserveTechnicalTokens=" & If(options.PreserveTechnicalTokens, "1", "0"))
                sb.AppendLine("UseCostTerms=" & If(options.UseCostTerms, "1", "0"))
                sb.AppendLine("PreserveLineBreaks=" & If(options.PreserveLineBreaks, "1", "0"))
                sb.AppendLine("BatchSize=" & options.BatchSize.ToString(CultureInfo.InvariantCulture))
                sb.AppendLine("TimeoutSeconds=" & options.TimeoutSeconds.ToString(CultureInfo.InvariantCulture))
                ' The UTF-8 byte order mark written here is consumed when Load reads the file as
                ' UTF-8.
                File.WriteAllText(GetStoragePath(), sb.ToString(), New UTF8Encoding(True))
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' A failure to create the folder is ignored here; the read or write that follows then
        ''' fails and is swallowed by its caller's Catch.
        ''' </summary>
        Private Shared Function GetStoragePath() As String
            Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), FolderName)
            If Not Directory.Exists(folder) Then
                Try
                    Directory.CreateDirectory(folder)
                Catch
                End Try
            End If
            Return Path.Combine(folder, FileName)
        End Function

        Private Shared Sub ApplyValue(options As TranslateOptions, key As String, value As String)
            Select Case key
                Case "SourceLanguage"
                    options.SourceLanguage = value
                Case "TargetLanguage"
                    options.TargetLanguage = value
                Case "WriteMode"
                    Dim writeMode As Integer
                    ' Non-numeric or out-of-range values, such as "3" or "-1", leave WriteMode
                    ' unchanged.
                    If Integer.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, writeMode) AndAlso writeMode >= 0 AndAlso writeMode <= 2 Then options.WriteMode = CType(writeMode, TranslateWriteMode)
                Case "SkipFormulaCells"
                    options.SkipFormulaCells = IsTrue(value)
                Case "SkipNumbersDatesAndBlanks"
                    options.SkipNumbersDatesAndBlanks = IsTrue(value)
                Case "PreserveTechnicalTokens"
                    options.PreserveTechnicalTokens = IsTrue(value)
                Case "UseCostTerms"
                    options.UseCostTerms = IsTrue(value)
                Case "PreserveLineBreaks"
                    options.PreserveLineBreaks = IsTrue(value)
                Case "BatchSize"
                    Dim batchSize As Integer
                    ' An unparseable value, such as "ten", leaves the default; the parsed number
                    ' is taken as is.
                    If Integer.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, batchSize) Then options.BatchSize = batchSize
                Case "TimeoutSeconds"
                    Dim timeoutSeconds As Integer
                    If Integer.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, timeoutSeconds) Then options.TimeoutSeconds = timeoutSeconds
            End Select
        End Sub

        ''' <summary>
        ''' Values are already trimmed by Load, so "1", "true" and "TRUE" give True, while "yes" or
        ''' "0" give False.
        ''' </summary>
        Private Shared Function IsTrue(value As String) As Boolean
            Return value = "1" OrElse String.Equals(value, "true", StringComparison.OrdinalIgnoreCase)
        End Function
    End Class
End Namespace
