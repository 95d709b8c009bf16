' Result of checking user input before a run. It is either valid with a copy of the options, or
' invalid with a message and title.
Option Strict On
Option Explicit On

Namespace 零星工具箱.批量处理.批量隔列插列
Public Class AlternateColumnInsertValidationResult

    Public Property IsValid As Boolean
    Public Property ErrorMessage As String = ""
    Public Property ErrorTitle As String = ""
    Public Property Options As AlternateColumnInsertOptions

    ''' <summary>
    ''' A Nothing argument becomes default options, and the stored copy is separate from the
    ''' caller's instance.
    ''' </summary>
    Public Shared Function Success(options As AlternateColumnInsertOptions) As AlternateColumnInsertValidationResult
        Return New AlternateColumnInsertValidationResult() With {
            .IsValid = True,
            .Options = If(options, New AlternateColumnInsertOptions()).Clone()
        }
    End Function

    ''' <summary>
    ''' Options stays Nothing on failure, and a Nothing message or title becomes an empty string.
    ''' </summary>
    Public Shared Function Fail(errorMessage As String,
                                errorTitle As String) As AlternateColumnInsertValidationResult
        Return New AlternateColumnInsertValidationResult() With {
            .IsValid = False,
            .ErrorMessage = If(errorMessage, ""),
            .ErrorTitle = If(errorTitle, "")
        }
    End Function

End Class
End Namespace
