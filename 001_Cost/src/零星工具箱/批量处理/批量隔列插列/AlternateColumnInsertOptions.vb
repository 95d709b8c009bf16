' Holds the interval and insert counts for one run, defaulting to 5 and 1. Clone returns a
' separate copy, so later edits to the source do not change it.
Option Strict On
Option Explicit On

Namespace 零星工具箱.批量处理.批量隔列插列
Public Class AlternateColumnInsertOptions

    Public Property IntervalColumnCount As Integer = 5
    Public Property InsertColumnCount As Integer = 1

    Public Function Clone() As AlternateColumnInsertOptions
        Return New AlternateColumnInsertOptions() With {
            .IntervalColumnCount = Me.IntervalColumnCount,
            .InsertColumnCount = Me.InsertColumnCount
        }
    End Function

End Class
End Namespace
