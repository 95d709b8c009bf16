' Print margin presets and orientation choices, with Auto listed beside explicit portrait and
' landscape.
Namespace 工作表工具.工作表导航.标准打印准备
Public Enum StandardPrintMarginMode
    Normal
    Wide
    Narrow
End Enum

Public Enum StandardPrintOrientationMode
    Auto
    Portrait
    Landscape
End Enum
End Namespace
