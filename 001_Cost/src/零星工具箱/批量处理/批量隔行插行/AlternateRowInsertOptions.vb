' Settings for one row-insertion run. Clone copies both values, so a validated snapshot does not
' share state with the object it was taken from.
Namespace 零星工具箱.批量处理.批量隔行插行
    Public Class AlternateRowInsertOptions
        Public Property IntervalRowCount As Integer = 5
        Public Property InsertRowCount As Integer = 1

        Public Function Clone() As AlternateRowInsertOptions
            Return New AlternateRowInsertOptions With {
                .IntervalRowCount = IntervalRowCount,
                .InsertRowCount = InsertRowCount
            }
        End Function
    End Class
End Namespace
