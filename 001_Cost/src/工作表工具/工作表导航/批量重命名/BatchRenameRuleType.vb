' Three batch-rename rule kinds: HongYe, SiWeiEr and Custom.
Namespace 工作表工具.工作表导航.批量重命名
Public Enum BatchRenameRuleType
    HongYe
    SiWeiEr
    Custom
End Enum
End Namespace
