' Outcome of validating row-insertion input: either valid with an options snapshot, or invalid
' with a message and title. Success clones the options, using defaults when given null, so later
' edits to the source do not change the result. Fail leaves Options as Nothing.
Namespace 零星工具箱.批量处理.批量隔行插行
    Public Class AlternateRowInsertValidationResult
        Public Property IsValid As Boolean
        Public Property ErrorMessage As String = ""
        Public Property ErrorTitle As String = ""
        Public Property Options As AlternateRowInsertOptions

        Public Shared Function Success(options As AlternateRowInsertOptions) As AlternateRowInsertValidationResult
            Return New AlternateRowInsertValidationResult With {
                .IsValid = True,
                .Options = If(options, New AlternateRowInsertOptions()).Clone()
            }
        End Function

        Public Shared Function Fail(errorMessage As String, errorTitle As String) As AlternateRowInsertValidationResult
            Return New AlternateRowInsertValidationResult With {
                .IsValid = False,
                .ErrorMessage = If(errorMessage, ""),
                .ErrorTitle = If(errorTitle, "")
            }
        End Function
    End Class
End Namespace
