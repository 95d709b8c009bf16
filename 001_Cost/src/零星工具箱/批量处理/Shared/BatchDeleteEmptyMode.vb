' Two modes, Rows and Columns, selecting what empty-item deletion targets.
Namespace 零星工具箱.批量处理.Shared
    Public Enum BatchDeleteEmptyMode
        Rows
        Columns
    End Enum
End Namespace
