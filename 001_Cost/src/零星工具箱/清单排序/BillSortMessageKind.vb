' Four message severities, None to Error, for BillSort results.
Namespace 零星工具箱.清单排序
    Public Enum BillSortMessageKind
        None
        Information
        Warning
        [Error]
    End Enum
End Namespace
