' Plain data holders for the translation feature, with no behaviour of their own. They hold run
' options with defaults, counts from a term import, a summary of the selected cells, and one work
' item per cell that pairs source and target Excel ranges with the source text, its translation
' and any error message.
Imports Microsoft.Office.Interop.Excel

Namespace 零星工具箱.翻译
Public Class TranslateOptions
    Public Property SourceLanguage As String = "中文"
    Public Property TargetLanguage As String = "英文"
    Public Property WriteMode As TranslateWriteMode = TranslateWriteMode.Overwrite
    Public Property SkipFormulaCells As Boolean = True
    Public Property SkipNumbersDatesAndBlanks As Boolean = True
    Public Property PreserveTechnicalTokens As Boolean = True
    Public Property UseCostTerms As Boolean = True
    Public Property PreserveLineBreaks As Boolean = True
    Public Property BatchSize As Integer = 8
    Public Property TimeoutSeconds As Integer = 90
End Class

Public Class TranslateTermImportResult
    ''' <summary>本次导入的中英术语组数。</summary>
    Public Property ImportedPairCount As Integer
    Public Property EnabledPairCount As Integer
    Public Property DisabledPairCount As Integer
End Class

Public Class TranslateSelectionSummary
    Public Property AddressText As String = ""
    Public Property TextCellCount As Integer
    Public Property SkippedCellCount As Integer
    Public Property TotalCellCount As Integer
End Class

Public Class TranslateSelectionItem
    Public Property Id As String = ""
    Public Property SourceCell As Range
    Public Property TargetCell As Range
    ''' <summary>
    ''' String properties default to empty rather than Nothing, so readers can call string methods
    ''' on them without null checks.
    ''' </summary>
    Public Property Text As String = ""
    Public Property Translation As String = ""
    Public Property ErrorMessage As String = ""
End Class
End Namespace
