' Assembly-internal outcomes for column and row matching; only rows can be Moved.
Namespace 工作表工具.工作表对比
Friend Enum ColChangeType
    Matched
    Added
    Deleted
End Enum

Friend Enum RowChangeType
    Matched
    Added
    Deleted
    Moved
End Enum
End Namespace
