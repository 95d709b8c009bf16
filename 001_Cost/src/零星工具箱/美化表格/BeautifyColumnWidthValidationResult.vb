' Wraps the outcome of validating the column-width form: a valid flag, an error message and
' caption for display, and the confirmed options. Two factory methods build the valid and the
' failed shapes.
Imports Cost.零星工具箱.美化表格

Namespace 零星工具箱.美化表格

    Public Class BeautifyColumnWidthValidationResult
        Public Property IsValid As Boolean
        Public Property ErrorMessage As String
        Public Property ErrorCaption As String
        Public Property Options As BeautifyColumnWidthOptions

        ''' <summary>
        ''' A Nothing argument falls back to default options before Clone is called, so a successful
        ''' result never carries Nothing in Options.
        ''' </summary>
        Public Shared Function Success(options As BeautifyColumnWidthOptions) As BeautifyColumnWidthValidationResult
            Return New BeautifyColumnWidthValidationResult() With {
                .IsValid = True,
                .ErrorMessage = "",
                .ErrorCaption = "",
                .Options = If(options, New BeautifyColumnWidthOptions()).Clone()
            }
        End Function

        ''' <summary>
        ''' Options is Nothing on failure, so callers must check IsValid before reading it. A
        ''' missing caption defaults to "输入错误" and a missing message to an empty string.
        ''' </summary>
        Public Shared Function Fail(errorMessage As String, errorCaption As String) As BeautifyColumnWidthValidationResult
            Return New BeautifyColumnWidthValidationResult() With {
                .IsValid = False,
                .ErrorMessage = If(errorMessage, ""),
                .ErrorCaption = If(errorCaption, "输入错误"),
                .Options = Nothing
            }
        End Function
    End Class

End Namespace
