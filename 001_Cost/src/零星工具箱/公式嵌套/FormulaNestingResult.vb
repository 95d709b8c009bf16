' Plain data carriers passed between the nesting dialog, the use case and the module: a snapshot
' of the Excel selection, the user's options with their target workbook and sheet, a validation
' outcome, an execution outcome with counts and a message, and the form's saved state. The factory
' methods and Clone turn null strings into empty ones, so consumers can read text properties of
' values built through them without null checks.
Namespace 零星工具箱.公式嵌套
Public Class FormulaNestingSelectionInfo
    Public Property HasSelection As Boolean
    Public Property SelectionAddress As String = ""
    Public Property SelectionDisplayText As String = ""
    Public Property WorkbookName As String = ""
    Public Property WorkbookFullName As String = ""
    Public Property WorksheetName As String = ""
    Public Property IsSingleCell As Boolean
    Public Property SingleCellAddress As String = ""
    Public Property SingleCellReferenceText As String = ""
End Class

Public Class FormulaNestingOptions
    ''' <summary>
    ''' The default template uses the display placeholder and passes TryNormalizeTemplate: one
    ''' placeholder plus "+0" as remaining content.
    ''' </summary>
    Public Property TemplateText As String = "单元格原值+0"
    Public Property Operation As FormulaNestingOperation = FormulaNestingOperation.AddNesting
    Public Property TargetSelectionAddress As String = ""
    Public Property TargetWorkbookName As String = ""
    Public Property TargetWorkbookFullName As String = ""
    Public Property TargetWorksheetName As String = ""

    ''' <summary>
    ''' Copies every property, turning null strings into empty ones, so the copy is unaffected by
    ''' later edits to the source object's properties.
    ''' </summary>
    Public Function Clone() As FormulaNestingOptions
        Return New FormulaNestingOptions With {
            .TemplateText = If(TemplateText, String.Empty),
            .Operation = Operation,
            .TargetSelectionAddress = If(TargetSelectionAddress, String.Empty),
            .TargetWorkbookName = If(TargetWorkbookName, String.Empty),
            .TargetWorkbookFullName = If(TargetWorkbookFullName, String.Empty),
            .TargetWorksheetName = If(TargetWorksheetName, String.Empty)
        }
    End Function
End Class

Public Class FormulaNestingValidationResult
    Public Property IsValid As Boolean
    Public Property ErrorMessage As String = ""
    Public Property ErrorTitle As String = ""
    Public Property Options As FormulaNestingOptions

    ''' <summary>
    ''' Stores a clone of the options, or of a fresh default set when options is Nothing, so a valid
    ''' result never carries a null Options; Fail leaves Options as Nothing, so check IsValid first.
    ''' </summary>
    Public Shared Function Success(options As FormulaNestingOptions) As FormulaNestingValidationResult
        Return New FormulaNestingValidationResult With {
            .IsValid = True,
            .Options = If(options, New FormulaNestingOptions()).Clone()
        }
    End Function

    Public Shared Function Fail(errorMessage As String, errorTitle As String) As FormulaNestingValidationResult
        Return New FormulaNestingValidationResult With {
            .IsValid = False,
            .ErrorMessage = If(errorMessage, String.Empty),
            .ErrorTitle = If(errorTitle, String.Empty)
        }
    End Function
End Class

Public Class FormulaNestingExecutionResult
    Public Property IsSuccess As Boolean
    Public Property ProcessedCount As Integer
    Public Property SkippedCount As Integer
    Public Property Message As String = ""
    Public Property Caption As String = ""
    Public Property MessageKind As FormulaNestingMessageKind = FormulaNestingMessageKind.None

    ''' <summary>
    ''' Whitespace-only messages count as absent; the module's ShowResult uses this to skip the
    ''' message box.
    ''' </summary>
    Public ReadOnly Property HasMessage As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(Message)
        End Get
    End Property

    ''' <summary>
    ''' Negative counts are clamped to zero, e.g. -3 becomes 0, and the kind is Information only
    ''' when a non-blank message is given, otherwise None.
    ''' </summary>
    Public Shared Function Success(
                                   processedCount As Integer,
                                   skippedCount As Integer,
                                   Optional message As String = "",
                                   Optional caption As String = "") As FormulaNestingExecutionResult
        Return New FormulaNestingExecutionResult With {
            .IsSuccess = True,
            .ProcessedCount = Math.Max(0, processedCount),
            .SkippedCount = Math.Max(0, skippedCount),
            .Message = If(message, String.Empty),
            .Caption = If(caption, String.Empty),
            .MessageKind = If(String.IsNullOrWhiteSpace(message), FormulaNestingMessageKind.None, FormulaNestingMessageKind.Information)
        }
    End Function

    ''' <summary>
    ''' A failure keeps both counts at zero and takes its kind from the caller.
    ''' </summary>
    Public Shared Function Fail(message As String, caption As String, kind As FormulaNestingMessageKind) As FormulaNestingExecutionResult
        Return New FormulaNestingExecutionResult With {
            .IsSuccess = False,
            .Message = If(message, String.Empty),
            .Caption = If(caption, String.Empty),
            .MessageKind = kind
        }
    End Function
End Class

Public Class FormulaNestingFormState
    ''' <summary>
    ''' Holds the text shown before any selection is read; the template and operation defaults match
    ''' FormulaNestingOptions.
    ''' </summary>
    Public Property CurrentSelectionAddress As String = "(未选择)"
    Public Property HasTargetSelection As Boolean
    Public Property TargetSelectionAddress As String = ""
    Public Property TargetWorkbookName As String = ""
    Public Property TargetWorkbookFullName As String = ""
    Public Property TargetWorksheetName As String = ""
    Public Property TemplateText As String = "单元格原值+0"
    Public Property Operation As FormulaNestingOperation = FormulaNestingOperation.AddNesting
End Class
End Namespace
