' Two classification modes: ShortcutIndex and PhysicalCopies.
Namespace 工作表工具.资料整理
Public Enum InquiryClassificationMode
    ShortcutIndex
    PhysicalCopies
End Enum
End Namespace
