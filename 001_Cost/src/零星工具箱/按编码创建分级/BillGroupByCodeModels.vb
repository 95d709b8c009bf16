' Holds the data types for grouping rows by code: column choices for the code and sum pickers, the
' form's raw state, the parsed run options, and a validation result that carries either options or
' an error message and title. Column options and run options copy themselves through Clone, so a
' validation result keeps its own snapshot. Run options inherit EventArgs so they can be passed as
' an event argument.
Imports System.Windows.Forms

Namespace 零星工具箱.按编码创建分级

''' <summary>
''' Row number with the codes before and after it; IsOverflow starts True until set otherwise.
''' </summary>
Friend Class AmbiguousRowInfo
    Public Property Row As Integer
    Public Property PrevCode As String = ""
    Public Property NextCode As String = ""
    Public Property IsOverflow As Boolean = True
End Class

Public Class BillGroupByCodeColumnOption
    Public Property ColumnIndex As Integer
    Public Property ColumnLetter As String = ""
    Public Property HeaderText As String = ""  ' 第一层表头
    Public Property DisplayText As String = ""  ' 完整显示文本（如"J 200清水量"）
    
    ''' <summary>
    ''' Copies all four fields, turning any Nothing string into an empty one so the copy's text is
    ''' never Nothing.
    ''' </summary>
    Public Function Clone() As BillGroupByCodeColumnOption
        Return New BillGroupByCodeColumnOption With {
            .ColumnIndex = Me.ColumnIndex,
            .ColumnLetter = If(Me.ColumnLetter, ""),
            .HeaderText = If(Me.HeaderText, ""),
            .DisplayText = If(Me.DisplayText, "")
        }
    End Function
End Class

''' <summary>
''' Unparsed form values: the start row stays text here, while BillGroupByCodeOptions holds it as an
''' Integer.
''' </summary>
Public Class BillGroupByCodeFormState
    Public Property CodeColumns As New List(Of BillGroupByCodeColumnOption)
    Public Property SumColumns As New List(Of BillGroupByCodeColumnOption)
    Public Property SelectedCodeColumnIndex As Integer = 1
    Public Property StartRowText As String = "2"
    Public Property RunDataCleanFirst As Boolean = True
    Public Property MultiLevel As Boolean = True
    Public Property EnableSum As Boolean = False
    Public Property SelectedSumColumnIndex As Integer = 1
End Class

Public Class BillGroupByCodeValidationResult
    Public Property IsValid As Boolean
    Public Property ErrorMessage As String = ""
    Public Property ErrorTitle As String = ""
    Public Property Options As BillGroupByCodeOptions

    ''' <summary>
    ''' A Nothing argument yields default options; a clone is stored either way, so later edits to
    ''' the caller's object leave the result unchanged.
    ''' </summary>
    Public Shared Function Success(options As BillGroupByCodeOptions) As BillGroupByCodeValidationResult
        Return New BillGroupByCodeValidationResult With {
            .IsValid = True,
            .Options = If(options, New BillGroupByCodeOptions()).Clone()
        }
    End Function

    ''' <summary>
    ''' Options stays Nothing on failure; read it only when IsValid is True.
    ''' </summary>
    Public Shared Function Fail(errorMessage As String, errorTitle As String) As BillGroupByCodeValidationResult
        Return New BillGroupByCodeValidationResult With {
            .IsValid = False,
            .ErrorMessage = If(errorMessage, ""),
            .ErrorTitle = If(errorTitle, "")
        }
    End Function
End Class

Public Class BillGroupByCodeOptions
    Inherits EventArgs
    Public Property CodeColumnIndex As Integer = 1
    Public Property StartRow As Integer = 2
    Public Property RunDataCleanFirst As Boolean = True
    Public Property MultiLevel As Boolean = True
    Public Property EnableSum As Boolean = False
    Public Property SumColumnIndex As Integer = 0

    Public Function Clone() As BillGroupByCodeOptions
        Return New BillGroupByCodeOptions With {
            .CodeColumnIndex = Me.CodeColumnIndex,
            .StartRow = Me.StartRow,
            .RunDataCleanFirst = Me.RunDataCleanFirst,
            .MultiLevel = Me.MultiLevel,
            .EnableSum = Me.EnableSum,
            .SumColumnIndex = Me.SumColumnIndex
        }
    End Function
End Class

End Namespace
