' Four message severities, None to Error, for AutoSequenceSort results.
Namespace 零星工具箱.序号自动排序
    Public Enum AutoSequenceSortMessageKind
        None
        Information
        Warning
        [Error]
    End Enum
End Namespace
