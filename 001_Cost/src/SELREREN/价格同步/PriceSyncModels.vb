' Data classes for syncing values from a source worksheet into a target worksheet. They hold no
' logic beyond display text. PriceSyncOptions ties the parts together: two PriceSyncSheetRef
' objects, header and data-start rows, and lists of PriceSyncColumnMapping for matching rows and
' for the columns to write. The result classes carry per-cell preview rows, per-row item previews
' with duplicate source choices, and the counts from execution.
Namespace SELREREN.价格同步
''' <summary>
''' Identifies a worksheet by its workbook's name, the workbook's full name and the sheet name; all
''' three default to empty strings rather than Nothing.
''' </summary>
Public Class PriceSyncSheetRef
    Public Property WorkbookName As String = ""
    Public Property WorkbookFullName As String = ""
    Public Property WorksheetName As String = ""

    Public ReadOnly Property DisplayName As String
        Get
            Return WorksheetName
        End Get
    End Property

    Public ReadOnly Property FullDisplayName As String
        Get
            ' For WorkbookName "A.xlsx" and WorksheetName "Sheet1", this gives "[A.xlsx] Sheet1".
            Return "[" & WorkbookName & "] " & WorksheetName
        End Get
    End Property

    ''' <summary>
    ''' Returns only the sheet name, so same-named sheets from different workbooks show identical
    ''' text wherever ToString is used.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return DisplayName
    End Function
End Class

Public Class PriceSyncColumnOption
    Public Property ColumnIndex As Integer
    Public Property ColumnLetter As String = ""
    Public Property HeaderText As String = ""

    ''' <summary>
    ''' Shows only the column letter; HeaderText is not part of the displayed text.
    ''' </summary>
    Public ReadOnly Property DisplayName As String
        Get
            Return ColumnLetter
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return DisplayName
    End Function
End Class

''' <summary>
''' Pairs one source column index with one target column index; the same type serves both match and
''' write mappings.
''' </summary>
Public Class PriceSyncColumnMapping
    Public Property SourceColumnIndex As Integer
    Public Property TargetColumnIndex As Integer
End Class

Public Class PriceSyncOptions
    Public Property SourceSheet As PriceSyncSheetRef
    Public Property TargetSheet As PriceSyncSheetRef
    Public Property SourceHeaderRow As Integer
    Public Property TargetHeaderRow As Integer
    ''' <summary>
    ''' Data rows start at 2 by default, while the header rows default to 0.
    ''' </summary>
    Public Property SourceDataStartRow As Integer = 2
    Public Property TargetDataStartRow As Integer = 2
    Public Property MatchColumns As New List(Of PriceSyncColumnMapping)
    Public Property WriteColumns As New List(Of PriceSyncColumnMapping)
    Public Property PreserveFormulaCells As Boolean = True
    Public Property SkipBlankSourceValues As Boolean = True
    Public Property IgnoreInnerWhitespace As Boolean = True
    Public Property NormalizeFullHalfWidth As Boolean = True
    ''' <summary>
    ''' Keys are compared ordinally and case-insensitively, so two keys that differ only in letter
    ''' case share one entry.
    ''' </summary>
    Public Property DuplicateSourceRowChoices As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
End Class

Public Class PriceSyncDuplicateChoice
    Public Property SourceRow As Integer
    Public Property ValueText As String = ""
End Class

Public Class PriceSyncDuplicateGroup
    Public Property MatchKey As String = ""
    Public Property DisplayKey As String = ""
    Public Property Choices As New List(Of PriceSyncDuplicateChoice)
End Class

Public Class PriceSyncPreviewRow
    Public Property Status As String = ""
    Public Property TargetRow As Integer
    Public Property SourceRow As Integer
    Public Property MatchKey As String = ""
    Public Property TargetColumnIndex As Integer
    Public Property TargetColumnLetter As String = ""
    Public Property TargetHeader As String = ""
    Public Property OldValueText As String = ""
    Public Property NewValueText As String = ""
    Public Property [NewValue] As Object
    Public Property NewFormulaText As String = ""
    Public Property Message As String = ""
End Class

Public Class PriceSyncPreviewResult
    Public Property Rows As New List(Of PriceSyncPreviewRow)
    Public Property TargetRowCount As Integer
    Public Property MatchedTargetRows As Integer
    Public Property UnmatchedTargetRows As Integer
    Public Property DuplicateTargetRows As Integer
    Public Property WriteCellCount As Integer
    Public Property FormulaSkippedCount As Integer
    Public Property BlankSkippedCount As Integer
    Public Property UnchangedCount As Integer
    Public Property Message As String = ""
End Class

''' <summary>
''' Holds one row per target row, with parallel string lists of source and target values;
''' DuplicateChoices lists the candidate rows when RequiresSourceChoice is set.
''' </summary>
Public Class PriceSyncItemPreviewRow
    Public Property Status As String = ""
    Public Property TargetRow As Integer
    Public Property MatchKey As String = ""
    Public Property MatchDisplayText As String = ""
    Public Property SelectedSourceRow As Integer
    Public Property RequiresSourceChoice As Boolean
    Public Property SourceValues As New List(Of String)
    Public Property TargetValues As New List(Of String)
    Public Property DuplicateChoices As New List(Of PriceSyncDuplicateChoice)
    Public Property Message As String = ""
End Class

Public Class PriceSyncItemPreviewResult
    Public Property Rows As New List(Of PriceSyncItemPreviewRow)
    Public Property UnresolvedChoiceCount As Integer
    Public Property Message As String = ""
End Class

Public Class PriceSyncExecutionResult
    Public Property Success As Boolean
    Public Property WrittenCount As Integer
    Public Property TaggedCellCount As Integer
    Public Property TagFailureCount As Integer
    Public Property Message As String = ""
End Class
End Namespace
