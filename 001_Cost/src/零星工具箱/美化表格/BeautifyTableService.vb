' Declares three enums: column-width margin (Normal, Wide, Narrow), orientation (Portrait,
' Landscape), and the row-height input field, including None.
Namespace 零星工具箱.美化表格
    Public Enum BeautifyColumnWidthMarginMode
        Normal
        Wide
        Narrow
    End Enum

    Public Enum BeautifyColumnWidthOrientationMode
        Portrait
        Landscape
    End Enum

    Public Enum BeautifyRowHeightInputField
        None
        Increment
        StartRow
    End Enum
End Namespace
